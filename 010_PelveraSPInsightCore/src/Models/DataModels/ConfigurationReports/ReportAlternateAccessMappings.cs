/*
 * Holds one alternate access mapping line for a report: the web application, an internal URL, its
 * URL zone and a public URL zone, all as strings, with an Id key and a jobId that groups rows from
 * one run.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportAlternateAccessMappings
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
        public string Internal_URL
        {
            get;
            set;
        }
        public string URL_Zone
        {
            get;
            set;
        }
        public string Public_URL_Zone
        {
            get;
            set;
        }
    }
}
