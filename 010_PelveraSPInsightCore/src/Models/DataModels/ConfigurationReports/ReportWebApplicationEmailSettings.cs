/*
 * Holds one web application's outgoing e-mail settings for a report: the from and reply-to
 * addresses and the outbound SMTP server, all as strings, with an Id key and a jobId that groups
 * rows from one run.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportWebApplicationEmailSettings
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string Web_Application
        {
            get;
            set;
        }
        public string From_Address
        {
            get;
            set;
        }
        public string Reply_To_Address
        {
            get;
            set;
        }
        public string Outbound_SMTP_Server
        {
            get;
            set;
        }
    }
}
