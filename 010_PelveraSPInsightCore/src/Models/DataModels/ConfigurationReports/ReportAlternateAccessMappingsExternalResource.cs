/*
 * Has the same fields and types as ReportAlternateAccessMappings but is a distinct class with no
 * shared base type, so a list of one cannot hold the other and a change to one class is not
 * mirrored in the other.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportAlternateAccessMappingsExternalResource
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
