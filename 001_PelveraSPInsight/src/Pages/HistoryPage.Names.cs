using System.Windows.Controls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The names the dashboard's report history and the context page use for this page's parts:
    /// its frame, the result page it shows a picked report in, and its menu (the history filter).
    /// </summary>
    public partial class HistoryPage
    {
        internal Frame HistoryPageFrame { get { return HistoryFrame; } }
        internal ViewResult _HistoryContext { get { return _viewResult; } }
        internal ListBox historyFilter { get { return menuListBox; } }
    }
}
