/*
 * Security report row for one site collection administrator. It records the web application, site
 * collection URL, creation date as text, admin type, name, login and email, grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.SecurityReports
{
    public class ReportSiteCollectionAdministrators
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public string Web_Application { get; set; }
        public string Site_Collection_URL { get; set; }
        public string Created_Date { get; set; }
        public string Admin_Type { get; set; }
        public string Admin_Name { get; set; }
        public string Admin_Login_Name { get; set; }
        public string Admin_Email { get; set; }
    }
}
