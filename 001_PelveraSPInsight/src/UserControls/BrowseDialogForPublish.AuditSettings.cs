using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Opened from the audit settings: browses from the site URL entered there and puts the URL
    /// picked into its audit log path.
    /// </summary>
    public partial class BrowseDialogForPublish
    {
        public BrowseDialogForPublish(AuditSettings auditSettings, BrowseType browseType)
            : this(browseType, url => auditSettings.AuditLogPath.Text = url)
        {
            topSiteUrl = auditSettings.txturl.Text.Trim();
        }
    }
}
