/*
 * Holds one page's search-engine properties for a report: URL, page and browser titles, meta
 * description, keywords and an exclusion flag, all as strings, keyed by id and grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSEOProperties
    {
        [Key]
        public int id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string PageUrl
        {
            get;
            set;
        }
        public string PageTitle
        {
            get;
            set;
        }
        public string BrowserTitle
        {
            get;
            set;
        }
        public string MetaDescription
        {
            get;
            set;
        }
        public string Keywords
        {
            get;
            set;
        }
        /// <summary>
        /// A string flag, so the type permits any text or null.
        /// </summary>
        public string ExcludeFromSearchEngines
        {
            get;
            set;
        }
    }
}
