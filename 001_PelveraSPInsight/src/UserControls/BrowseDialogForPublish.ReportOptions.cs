using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Opened from ReportOptions: browses from the report's scope URL (or, for the publish
    /// location, from the URL typed there) and sets ReportOptions.SelectedDockitDocURL.
    /// </summary>
    public partial class BrowseDialogForPublish
    {
        public BrowseDialogForPublish(ReportOptions reportOptions, BrowseType browseType)
            : this(reportOptions, false, browseType)
        {
        }

        public BrowseDialogForPublish(ReportOptions reportOptions, bool publishLocation, BrowseType browseType)
            : this(browseType, url => reportOptions.SelectedDockitDocURL = url)
        {
            reportOptions.SelectedDockitDocURL = string.Empty;
            reportOptions.browseDialogForPublish = this;
            requestManager = reportOptions.requestManager;
            topSiteUrl = publishLocation && reportOptions.txtPublishPath.Text.Trim() != "" ? reportOptions.txtPublishPath.Text.Trim() : reportOptions._currentScopeURL;
        }
    }
}
