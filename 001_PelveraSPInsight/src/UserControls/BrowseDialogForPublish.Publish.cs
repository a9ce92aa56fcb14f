using Pelvera.SPInsight.Core.Exporting;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Opened from the Publish window: browses from the given top site (or the URL typed in the
    /// window) and puts the URL picked into its SharePoint URL box.
    /// </summary>
    public partial class BrowseDialogForPublish
    {
        public BrowseDialogForPublish(Publish publish, BrowseType browseType)
            : this(browseType, url => publish.SPUrl.Text = url)
        {
            topSiteUrl = publish.SPUrl.Text.Trim();
        }

        public BrowseDialogForPublish(Publish publish, BrowseType browseType, string topSiteUrl, string userName, ExportType exportType)
            : this(browseType, url => publish.SPUrl.Text = url)
        {
            this.topSiteUrl = topSiteUrl;
            this.userName = userName;
            this.exportType = exportType;
        }
    }
}
