using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of self-service site creation settings per web application.
    /// </summary>
    public class ReportSelfServiceSiteManagementView
    {
        /// <summary>
        /// A null source leaves all three values null.
        /// </summary>
        public ReportSelfServiceSiteManagementView(ReportSelfServiceSiteManagement selfServiceSiteManagement)
        {
            if (selfServiceSiteManagement != null)
            {
                WebApplication = selfServiceSiteManagement.WebApplication;
                // Both flags are copied as text, so the row shows whatever wording the source
                // used.
                SelfServiceSiteCreationEnabled = selfServiceSiteManagement.SelfServiceSiteCreationEnabled;
                RequireSecondaryContact = selfServiceSiteManagement.RequireSecondaryContact;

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
        /// Gets or sets the Self Service Site Creation Enabled
        /// </summary>        
        [DisplayName("Self Service Site Creation Enabled")]
        public string SelfServiceSiteCreationEnabled
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Require Secondary Contact
        /// </summary>
        [DisplayName("Require Secondary Contact")]
        public string RequireSecondaryContact
        {
            get;
            set;
        }
    }
}
