namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// Messages the result page shows.
    /// </summary>
    internal static class SPInsightMessageResource
    {
        internal static string SecurityResult_ClearSearch
        {
            get { return "The search has been cleared."; }
        }

        internal static string DeletedMessages_NoLogin
        {
            get { return "The sites of the selected login are shown."; }
        }
    }
}
