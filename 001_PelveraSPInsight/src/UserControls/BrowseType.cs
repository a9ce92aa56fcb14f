/*
 * What a browse dialog is for: report options, publishing or audit settings.
 */
namespace Pelvera.SPInsight.UserControls
{
    public enum BrowseType
    {
        BrowseForReportOptions,
        BrowseForPublish,
        BrowseForAuditSettings
    }
}
