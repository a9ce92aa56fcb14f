/*
 * Holds one site template row: the web it was found on, the template's category, title,
 * description and name, and an int template ID, keyed by Id and grouped by jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSiteTemplates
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
        public string Web_URL
        {
            get;
            set;
        }
        public string Web_Title
        {
            get;
            set;
        }
        public string Category
        {
            get;
            set;
        }
        public string Template_Title
        {
            get;
            set;
        }
        public string Description
        {
            get;
            set;
        }
        public string Template_Name
        {
            get;
            set;
        }
        /// <summary>
        /// An int separate from the Id key; several rows may carry the same Template_ID.
        /// </summary>
        public int Template_ID
        {
            get;
            set;
        }
    }
}
