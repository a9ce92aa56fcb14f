/*
 * Policy report row holding SharePoint Designer permissions at web application level. It records
 * four text flags for allowing the tool, letting site collection administrators detach pages,
 * customize master and layout pages, and see the URL structure. jobID ties the row to its run.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportSharePointDesignerSettingsWebApplicationLevel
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
        public string AllowSharePointDesignerToBeUsedInThisWebApplication
        {
            get;
            set;
        }
        public string AllowSiteCollectionAdministratorsToDetachPagesFromTheSiteTemplate
        {
            get;
            set;
        }
        public string AllowSiteCollectionAdministratorsToCustomizeMasterPagesAndLayoutPages
        {
            get;
            set;
        }
        public string AllowSiteCollectionAdministratorsToSeeTheURLStructureOfTheirWebSite
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
