/*
 * Report row for one page visit: the web application, site and page, the user, the client IP
 * address and the visit date, under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportPageVisits
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_Application { get; set; }
        public string Site_URL { get; set; }
        public string Page_URL { get; set; }
        public string User { get; set; } 
        public string Client_IP_Address { get; set; }
        public DateTime  Visited_Date { get; set; }
    }
}
