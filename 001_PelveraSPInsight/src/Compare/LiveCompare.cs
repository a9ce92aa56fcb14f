// The live-compare page (defined nowhere in the first commit; the 010 model of the same name
// holds only the snapshot list a task runner fills): it hosts the compare settings, the history
// page that manages the saved compares, and the frame in which a result is shown. Written from
// its callers, with only the members they use.
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core.Models;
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

        /// <summary>The saved settings of this compare task.</summary>
        public LiveCompareSettings liveSettings;

        /// <summary>The source and the target site of the compare (the settings' two site details).</summary>
        internal LiveCompareSettingsSite sourceSite;
        internal LiveCompareSettingsSite targetSite;

        /// <summary>The settings step (the sites picked in the explorer, then the task settings) and its frame.</summary>
        internal LiveCompareExplorer explorer;
        public Frame settingsNavigation = new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden };
        public DockPanel SettingsPanel = new DockPanel();

        /// <summary>The panel in which the running compare's task runner is shown.</summary>
        public StackPanel RunnerPanel = new StackPanel { Visibility = System.Windows.Visibility.Collapsed };

        /// <summary>The step header and the Next button, shown while the explorer is the step.</summary>
        public TextBlock stepHeader = new TextBlock { Text = "Select the source and the target content", Margin = new System.Windows.Thickness(5) };
        public Button nextButton = new Button { Content = "Next", Width = 80, Margin = new System.Windows.Thickness(5) };
        public DockPanel stepBar = new DockPanel();

        /// <summary>Whether this page makes a new compare task or edits a saved one.</summary>
        public TextBlock btnTask = new TextBlock { Text = "New Task", FontWeight = FontWeights.Bold, Margin = new System.Windows.Thickness(5) };

        /// <summary>The settings tab and the result tab.</summary>
        public TabControl LCtab = new TabControl();
        public Grid settingsGrid = new Grid();
        public Grid resultGrid = new Grid();

        private bool editMode;

        /// <summary>
        /// A compare page for the given settings: the settings tab shows the explorer in which the
        /// two sites are picked, then the task settings that save and run the compare; the result
        /// tab shows the compare history and the results.
        /// </summary>
        public LiveCompare(LiveCompareSettings settings, bool editMode) : this()
        {
            this.editMode = editMode;
            liveSettings = settings;
            if (liveSettings.SiteDetails[0] == null)
                liveSettings.SiteDetails[0] = new LiveCompareSettingsSite { isSource = true };
            if (liveSettings.SiteDetails[1] == null)
                liveSettings.SiteDetails[1] = new LiveCompareSettingsSite { isSource = false };
            sourceSite = liveSettings.SiteDetails[0];
            targetSite = liveSettings.SiteDetails[1];

            UIElement resultContent = (UIElement)Content;
            Content = null;
            resultGrid.Children.Add(resultContent);

            DockPanel.SetDock(nextButton, Dock.Right);
            stepBar.Children.Add(nextButton);
            DockPanel.SetDock(btnTask, Dock.Left);
            stepBar.Children.Add(btnTask);
            stepBar.Children.Add(stepHeader);
            nextButton.Click += nextButton_Click;
            DockPanel.SetDock(stepBar, Dock.Top);
            SettingsPanel.Children.Add(stepBar);
            SettingsPanel.Children.Add(settingsNavigation);
            DockPanel settingsContent = new DockPanel();
            DockPanel.SetDock(RunnerPanel, Dock.Top);
            settingsContent.Children.Add(RunnerPanel);
            settingsContent.Children.Add(SettingsPanel);
            settingsGrid.Children.Add(settingsContent);

            LCtab.Items.Add(new TabItem { Header = "Compare", Content = settingsGrid });
            LCtab.Items.Add(new TabItem { Header = "Results", Content = resultGrid });
            Content = LCtab;

            explorer = new LiveCompareExplorer(liveSettings, sourceSite, targetSite, editMode);
            settingsNavigation.Navigate(explorer);
        }

        /// <summary>The name of the compare task, matched against the progress the job sends.</summary>
        public string TaskName
        {
            get { return liveSettings != null ? liveSettings.TaskName : null; }
        }

        /// <summary>
        /// From the explorer to the task settings, where the compare is named, saved and run; the
        /// step bar is hidden until the task settings go back to the explorer.
        /// </summary>
        private void nextButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            settingsNavigation.Navigate(new SnapShotTaskSettings(this, editMode));
            nextButton.Visibility = System.Windows.Visibility.Collapsed;
            stepHeader.Visibility = System.Windows.Visibility.Collapsed;
            stepBar.Visibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// The task runner that shows the running compare's progress: the one in RunnerPanel, or a
        /// new one put there on first use.
        /// </summary>
        public UserControls.CompareTaskRunner Runner
        {
            get
            {
                UserControls.CompareTaskRunner runner = RunnerPanel.Children.Count > 0 ? RunnerPanel.Children[0] as UserControls.CompareTaskRunner : null;
                if (runner == null)
                {
                    runner = new UserControls.CompareTaskRunner { TaskName = TaskName };
                    RunnerPanel.Children.Insert(0, runner);
                }
                return runner;
            }
        }

        /// <summary>Clears the runner's progress for a new run.</summary>
        public void ResetProgress()
        {
            SourceProgressBar.Value = 0;
            TargetProgressBar.Value = 0;
            OverallProgressBar.Value = 0;
            PercentageText.Text = "";
        }

        // The progress names the hub uses on the page, pointed at its runner.
        public TextBlock TaskNameText { get { return Runner.TaskNameText; } }
        public Button TaskEndButton { get { return Runner.TaskEndButton; } }
        public ProgressBar OverallProgressBar { get { return Runner.OverallProgressBar; } }
        public ProgressBar SourceProgressBar { get { return Runner.SourceProgressBar; } }
        public ProgressBar TargetProgressBar { get { return Runner.TargetProgressBar; } }
        public TextBlock SourceSiteText { get { return Runner.SourceSiteText; } }
        public TextBlock TargetSiteText { get { return Runner.TargetSiteText; } }
        public TextBlock SourceStatusText { get { return Runner.SourceStatusText; } }
        public TextBlock TargetStatusText { get { return Runner.TargetStatusText; } }
        public TextBlock PercentageText { get { return Runner.PercentageText; } }
        public Label RunTimeLabel { get { return Runner.RunTimeLabel; } }
        public TextBlock TimeRemainingText { get { return Runner.TimeRemainingText; } }
        public TextBlock SourceItemsToProcessText { get { return Runner.SourceItemsToProcessText; } }
        public TextBlock SourceItemsProcessedText { get { return Runner.SourceItemsProcessedText; } }
        public TextBlock SourceItemsRemainingText { get { return Runner.SourceItemsRemainingText; } }
        public TextBlock SourceListsToProcessText { get { return Runner.SourceListsToProcessText; } }
        public TextBlock SourceListsProcessedText { get { return Runner.SourceListsProcessedText; } }
        public TextBlock SourceListsRemainingText { get { return Runner.SourceListsRemainingText; } }
        public TextBlock SourceListItemsToProcessText { get { return Runner.SourceListItemsToProcessText; } }
        public TextBlock SourceListItemsProcessedText { get { return Runner.SourceListItemsProcessedText; } }
        public TextBlock SourceListItemsRemainingText { get { return Runner.SourceListItemsRemainingText; } }
        public TextBlock TargetItemsToProcessText { get { return Runner.TargetItemsToProcessText; } }
        public TextBlock TargetItemsProcessedText { get { return Runner.TargetItemsProcessedText; } }
        public TextBlock TargetItemsRemainingText { get { return Runner.TargetItemsRemainingText; } }
        public TextBlock TargetListsToProcessText { get { return Runner.TargetListsToProcessText; } }
        public TextBlock TargetListsProcessedText { get { return Runner.TargetListsProcessedText; } }
        public TextBlock TargetListsRemainingText { get { return Runner.TargetListsRemainingText; } }
        public TextBlock TargetListItemsToProcessText { get { return Runner.TargetListItemsToProcessText; } }
        public TextBlock TargetListItemsProcessedText { get { return Runner.TargetListItemsProcessedText; } }
        public TextBlock TargetListItemsRemainingText { get { return Runner.TargetListItemsRemainingText; } }

        // The names the hub and the notification centre use for the page's parts.
        internal LiveCompare CompareSettings { get { return this; } }
        public DockPanel ButtonPanel { get { return stepBar; } }
        public DockPanel ViewResultPanel { get { return compareReport; } }
        internal TabControl ResultTabs { get { return LCtab; } }
        internal TabControl CompareState { get { return LCtab; } }
        internal Frame ResultFrame { get { return PageFrame; } }
        internal Frame CompareViewResultFrame { get { return PageFrame; } }
        internal CompareViewResult CompareResult { get { return viewResult; } set { viewResult = value; } }
        internal CompareViewResult compareViewResult { get { return viewResult; } set { viewResult = value; } }
        internal CompareHistoryPage manageTaskWindow { get { return liveCompareManager; } }
    }
}
