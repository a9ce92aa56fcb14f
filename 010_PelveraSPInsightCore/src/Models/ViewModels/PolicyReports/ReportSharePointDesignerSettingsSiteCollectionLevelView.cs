using System.ComponentModel;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;
namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of designer settings for a single site collection, labelled with its web
    /// application.
    /// </summary>
    public class ReportSharePointDesignerSettingsSiteCollectionLevelView
    {
        /// <summary>
        /// A null source leaves every value null.
        /// </summary>
        public ReportSharePointDesignerSettingsSiteCollectionLevelView(ReportSharePointDesignerSettingsSiteCollectionLevel siteColl)
        {
            if (siteColl != null)
            {
                WebApplication = siteColl.WebApplication;
                SiteCollectionURL = siteColl.SiteCollectionURL;
                // The four permission flags are copied as text and shown unchanged, each under its
                // own full-sentence column header.
                AllowSiteOwnersAndDesignersToUseSharePointDesignerInThisSiteCollection = siteColl.AllowSiteOwnersAndDesignersToUseSharePointDesignerInThisSiteCollection;
                AllowSiteOwnersAndDesignersToDetachPagesFromTheSiteDefinition = siteColl.AllowSiteOwnersAndDesignersToDetachPagesFromTheSiteDefinition;
                AllowSiteOwnersAndDesignersToCustomizeMasterPagesAndLayoutPages = siteColl.AllowSiteOwnersAndDesignersToCustomizeMasterPagesAndLayoutPages;
                AllowSiteOwnersAndDesignersToSeeTheHiddenURLStructureOfTheirWebSite = siteColl.AllowSiteOwnersAndDesignersToSeeTheHiddenURLStructureOfTheirWebSite;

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
        /// Gets or sets the Site Collection URL
        /// </summary>
        [DisplayName("Site Collection URL")]
        public string SiteCollectionURL
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Owners and Designers to use SharePoint Designer in this Site Collection
        /// </summary>
        [DisplayName("Allow Site Owners and Designers to use SharePoint Designer in this Site Collection")]
        public string AllowSiteOwnersAndDesignersToUseSharePointDesignerInThisSiteCollection
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the AllowSiteOwnersAndDesignersToDetachPagesFromTheSiteDefinition
        /// </summary>
        [DisplayName("Allow Site Owners and Designers to Detach Pages from the Site Definition")]
        public string AllowSiteOwnersAndDesignersToDetachPagesFromTheSiteDefinition
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Owners and Designers to Customize Master Pages and Layout Pages
        /// </summary>
        [DisplayName("Allow Site Owners and Designers to Customize Master Pages and Layout Pages")]
        public string AllowSiteOwnersAndDesignersToCustomizeMasterPagesAndLayoutPages
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Allow Site Owners and Designers to See the Hidden URL structure of their Web Site
        /// </summary>
        [DisplayName("Allow Site Owners and Designers to See the Hidden URL structure of their Web Site")]
        public string AllowSiteOwnersAndDesignersToSeeTheHiddenURLStructureOfTheirWebSite
        {
            get;
            set;
        }
    }
}
