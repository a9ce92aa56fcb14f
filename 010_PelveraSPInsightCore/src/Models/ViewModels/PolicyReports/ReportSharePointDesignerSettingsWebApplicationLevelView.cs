using System.ComponentModel;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of designer settings for a web application.
    /// </summary>
    public class ReportSharePointDesignerSettingsWebApplicationLevelView
    {

        /// <summary>
        /// A null source leaves every value null.
        /// </summary>
        public ReportSharePointDesignerSettingsWebApplicationLevelView( ReportSharePointDesignerSettingsWebApplicationLevel WebApp)
        {
            if (WebApp != null)
            {
                WebApplication = WebApp.WebApplication;
                // The four flags are text values taken unchanged from the source row.
                AllowSharePointDesignerToBeUsedInThisWebApplication = WebApp.AllowSharePointDesignerToBeUsedInThisWebApplication;
                AllowSiteCollectionAdministratorsToDetachPagesFromTheSiteTemplate = WebApp.AllowSiteCollectionAdministratorsToDetachPagesFromTheSiteTemplate;
                AllowSiteCollectionAdministratorsToCustomizeMasterPagesAndLayoutPages = WebApp.AllowSiteCollectionAdministratorsToCustomizeMasterPagesAndLayoutPages;
                // The property name here omits "Hidden", unlike the matching site-collection-level
                // property. Any code that maps between the two levels must match them by meaning,
                // not by name.
                AllowSiteCollectionAdministratorsToSeeTheURLStructureOfTheirWebSite = WebApp.AllowSiteCollectionAdministratorsToSeeTheURLStructureOfTheirWebSite;

            }

        }
        /// <summary>
        /// Gets or sets the Web Application
        /// </summary>
        [DisplayName("Web Application")]
        public string WebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow SharePoint Designer to be used in this Web Application
        /// </summary>        
        [DisplayName("Allow SharePoint Designer to be used in this Web Application")]
        public string AllowSharePointDesignerToBeUsedInThisWebApplication
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Collection Administrators to Detach Pages from the Site Template
        /// </summary>
        [DisplayName("Allow Site Collection Administrators to Detach Pages from the Site Template")]
        public string AllowSiteCollectionAdministratorsToDetachPagesFromTheSiteTemplate
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Collection Administrators to Customize Master Pages and Layout Pages
        /// </summary>
        [DisplayName("Allow Site Collection Administrators to Customize Master Pages and Layout Pages")]
        public string AllowSiteCollectionAdministratorsToCustomizeMasterPagesAndLayoutPages
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Collection Administrators to see the URL Structure of their Web Site
        /// </summary>
        [DisplayName("Allow Site Collection Administrators to see the URL Structure of their Web Site")]
        public string AllowSiteCollectionAdministratorsToSeeTheURLStructureOfTheirWebSite
        {
            get;
            set;
        }
    }
}
