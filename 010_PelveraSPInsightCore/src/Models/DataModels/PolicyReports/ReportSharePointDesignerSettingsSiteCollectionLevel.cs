/*
 * Policy report row holding SharePoint Designer permissions for one site collection within a web
 * application. It records four allow flags, as text, for use of the tool, detaching pages,
 * customizing master and layout pages, and seeing the hidden URL structure.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportSharePointDesignerSettingsSiteCollectionLevel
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
        public string SiteCollectionURL
        {
            get;
            set;
        }
        /// <summary>
        /// Flag values are strings, so their exact spelling decides how they compare or display.
        /// </summary>
        public string AllowSiteOwnersAndDesignersToUseSharePointDesignerInThisSiteCollection
        {
            get;
            set;
        }
        public string AllowSiteOwnersAndDesignersToDetachPagesFromTheSiteDefinition
        {
            get;
            set;
        }
        public string AllowSiteOwnersAndDesignersToCustomizeMasterPagesAndLayoutPages
        {
            get;
            set;
        }
        public string AllowSiteOwnersAndDesignersToSeeTheHiddenURLStructureOfTheirWebSite
        {
            get;
            set;
        }
        public int jobID { get; set; }
    }
}
