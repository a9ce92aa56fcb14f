namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Opened from the snapshot task settings: browses from the publish path chosen there and
    /// sets its publishPath.
    /// </summary>
    public partial class BrowseDialogForPublish
    {
        public BrowseDialogForPublish(SnapShotTaskSettings taskSettings, BrowseType browseType, string publishPath)
            : this(browseType, url => taskSettings.publishPath = url)
        {
            taskSettings.browseDialogForPublish = this;
            topSiteUrl = publishPath;
        }
    }
}
