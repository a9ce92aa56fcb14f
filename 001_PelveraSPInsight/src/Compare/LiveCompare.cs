// The live-compare page (defined nowhere in the first commit; the 010 model of the same name
// holds only the snapshot list a task runner fills): it hosts the compare settings, the history
// page that manages the saved compares, and the frame in which a result is shown. Written from
// its callers, with only the members they use.
using System.Windows.Controls;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight
{
    public partial class LiveCompare : Page
    {
        /// <summary>The frame that shows the history, a result or the activity log.</summary>
        public Frame PageFrame;

        /// <summary>The result page shown last in PageFrame.</summary>
        public CompareViewResult viewResult;

        /// <summary>The show options (columns, properties, workflows, existence) of the tree.</summary>
        public CompareSettingsControl CompareSettingsControl;

        /// <summary>The compare report area, shown once a result is loaded.</summary>
        public DockPanel compareReport = new DockPanel { Visibility = System.Windows.Visibility.Collapsed };

        /// <summary>The start panel, hidden once a result is loaded.</summary>
        public DockPanel startComparison = new DockPanel();

        /// <summary>The history page, which reads a compare's saved settings.</summary>
        internal CompareHistoryPage liveCompareManager;

        public LiveCompare()
        {
            CompareSettingsControl = new CompareSettingsControl();
            PageFrame = new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden };
            DockPanel panel = new DockPanel();
            DockPanel.SetDock(CompareSettingsControl, Dock.Top);
            panel.Children.Add(CompareSettingsControl);
            DockPanel.SetDock(startComparison, Dock.Top);
            panel.Children.Add(startComparison);
            DockPanel.SetDock(compareReport, Dock.Top);
            panel.Children.Add(compareReport);
            panel.Children.Add(PageFrame);
            Content = panel;
            liveCompareManager = new CompareHistoryPage(this);
            PageFrame.Navigate(liveCompareManager);
        }
    }
}
