/*
 * Defines the row shape for a web application summary report. Each instance holds version, host,
 * port, zone, authentication, SSL, application pool and content database details for one web
 * application.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportWebApplicationSummary
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_Application { get; set; }
        public String Version { get; set; }
        public String Host_Name { get; set; }
        /// <summary>
        /// The only numeric field besides the keys; the database count below is a string.
        /// </summary>
        public int Port_Number { get; set; }
        public String Zone { get; set; }
        public String Allow_Anonymous { get; set; }
        public String Authentication_Mode { get; set; }
        public String Authentication_Provider { get; set; }
        public String Use_Secure_Sockets_Layer { get; set; }
        public String Application_Pool_Name { get; set; }
        public String Application_Pool_Status { get; set; }
        public String Identity_Type { get; set; }
        public String UserName { get; set; }
        /// <summary>
        /// Stored as a string, so it is not checked against the entries listed in
        /// Content_Databases.
        /// </summary>
        public String Number_Of_Content_Databases { get; set; }
        public String Content_Databases { get; set; }
    }
}
