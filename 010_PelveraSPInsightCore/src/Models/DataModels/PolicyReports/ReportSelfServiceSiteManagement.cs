/*
 * Policy report row recording, per web application and job, whether self-service site creation is
 * enabled and whether a secondary contact is required. Both flags are kept as text.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportSelfServiceSiteManagement
    {
        [Key]
        public int ID
        {
            get;
            set;
        }
        public string WebApplication
        {
            get;
            set;
        }
        public string SelfServiceSiteCreationEnabled
        {
            get;
            set;
        }
        public string RequireSecondaryContact
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
