using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Microsoft.Windows.Controls.Ribbon;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// MainWindow has no XAML (Home, the window App shows, derives from it): the elements its
    /// generated connection code expects are created here, by connection id, and handed to
    /// Connect, which names them and wires their handlers as the compiled XAML would.
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>Set once the elements are connected.</summary>
        private bool ihO4r;

        /// <summary>The element type of each connection id of Connect (index 0 unused; null: none).</summary>
        private static readonly Type[] ConnectedElementTypes =
        {
            null,
            typeof(MainWindow), typeof(Grid), typeof(Grid), typeof(Button), typeof(ListBox), typeof(ListBoxItem),
            typeof(ListBoxItem), typeof(ListBoxItem), typeof(Grid), typeof(DockPanel), typeof(StackPanel), typeof(TextBlock),
            typeof(StackPanel), typeof(StackPanel), typeof(StackPanel), typeof(TextBlock), typeof(TextBlock), typeof(StackPanel),
            typeof(Button), typeof(StackPanel), typeof(Grid), typeof(Button), typeof(Button), typeof(Button),
            typeof(Button), typeof(Grid), typeof(TextBlock), typeof(TextBlock), typeof(TextBlock), typeof(TextBlock),
            typeof(Button), typeof(TextBlock), typeof(Button), typeof(TextBlock), typeof(StackPanel), typeof(TextBox),
            typeof(TextBlock), typeof(Button), typeof(Grid), typeof(Ribbon), null, typeof(RibbonTab),
            typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton),
            typeof(RibbonButton), typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup), typeof(CheckBox), typeof(CheckBox), typeof(CheckBox),
            typeof(CheckBox), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(Grid), typeof(Border), typeof(TabControl), typeof(TabItem), null,
            typeof(System.Windows.Controls.ListView), typeof(GridView), typeof(Loading), typeof(TabItem), null, typeof(System.Windows.Controls.ListView),
            typeof(GridView), typeof(System.Windows.Controls.ListView), typeof(Loading), typeof(GridSplitter), typeof(Border), typeof(Grid),
            typeof(Border), typeof(Grid), typeof(TextBlock), typeof(Button), typeof(Button), typeof(System.Windows.Controls.ListView),
            typeof(GridView), null, typeof(DockPanel), typeof(ToggleButton), typeof(ToggleButton), typeof(ToggleButton),
            typeof(ToggleButton), typeof(DockPanel), typeof(DockPanel), typeof(TextBlock), typeof(ProgressBar), typeof(ResizeGrip),
            typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel),
            typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel),
        };

        public void InitializeComponent()
        {
            if (ihO4r)
            {
                return;
            }
            for (int connectionId = 1; connectionId < ConnectedElementTypes.Length; connectionId++)
            {
                Type elementType = ConnectedElementTypes[connectionId];
                if (elementType != null)
                {
                    Connect(connectionId, elementType == typeof(MainWindow) ? this : Activator.CreateInstance(elementType));
                }
            }
            LayOutElements();
            ihO4r = true;
        }

        /// <summary>
        /// Puts the connected elements in their places: the root grid (windowRootGrid) holds the start
        /// screen (startScreen: back button, the Account/Help/Exit list and their panels) and the main
        /// grid (mainWindowGrid: the ribbon, the task tabs beside the running-task log pane, the progress
        /// bar and the bottom bar). Home shows the root grid in its window.
        /// </summary>
        private void LayOutElements()
        {
            accountItem.Name = "Account";
            accountItem.Content = "Account";
            helpItem.Name = "Help";
            helpItem.Content = "Help";
            exitItem.Name = "Exit";
            exitItem.Content = "Exit";
            btnBackstageBack.Content = "Back";
            lstActions.Items.Add(accountItem);
            lstActions.Items.Add(helpItem);
            lstActions.Items.Add(exitItem);
            StackPanel startMenu = new StackPanel { Width = 160 };
            startMenu.Children.Add(btnBackstageBack);
            startMenu.Children.Add(lstActions);
            AddChildren(accountUserPanel.Children, accountFullNameText, accountUserNameText);
            glt.Content = "Licensing";
            gls.Children.Add(glt);
            AddChildren(Ua1if.Children, ZBanwZ, wSjHWZ, k50wjZ, accountUserPanel, gls, glu);
            glp.Children.Add(Ua1if);
            accountPanel.Children.Add(glp);
            btnBackstageHelp.Content = "Help";
            btnBackstageUserManual.Content = "User Manual";
            btnBackstageContactUs.Content = "Contact Us";
            v8cedZ.Content = "Buy Now";
            StackPanel helpButtons = new StackPanel();
            AddChildren(helpButtons.Children, btnBackstageHelp, btnBackstageUserManual, btnBackstageContactUs, v8cedZ);
            helpPanel.Children.Add(helpButtons);
            AddChildren(gmf.Children, gmg, gmh, CsvFileLocationBrowse);
            StackPanel generalSettings = new StackPanel();
            AddChildren(generalSettings.Children, Pqbo2Z, gly, glz, programFilesPathText, gmb, userDataPathText, gmd, copyrightText, gmf);
            glx.Children.Add(generalSettings);
            helpPanel.Visibility = Visibility.Collapsed;
            glx.Visibility = Visibility.Collapsed;
            DockPanel startPanels = new DockPanel();
            DockPanel.SetDock(startMenu, Dock.Left);
            AddChildren(startPanels.Children, startMenu, accountPanel, helpPanel, glx);
            startScreen.Children.Add(startPanels);
            startScreen.Visibility = Visibility.Collapsed;

            // The ribbon: one tab of groups, each button labelled by the job of its handler.
            SetRibbonButton(btnConnectAgent, "Connect Agent");
            SetRibbonButton(btnSqlSettings, "SQL Settings");
            SetRibbonButton(btnNewTask, "New Task");
            SetRibbonButton(btnEditTask, "Edit Task");
            SetRibbonButton(btnDeleteTask, "Delete Task");
            SetRibbonButton(btnRibbonPingAgent, "Ping Agent");
            SetRibbonButton(btnUnregisterAgent, "Unregister Agent");
            SetRibbonButton(btnReprovisionAgent, "Reprovision Agent");
            SetRibbonButton(btnViewSnapshot, "View Snapshot");
            SetRibbonButton(btnViewTask, "View Task");
            SetRibbonButton(btnRunNow, "Run Now");
            SetRibbonButton(btnRibbonHelp, "Help");
            SetRibbonButton(btnRibbonUserManual, "User Manual");
            SetRibbonButton(btnRibbonContactUs, "Contact Us");
            SetRibbonButton(gna, "Buy Now");
            SetRibbonButton(gnb, "Licensing");
            SetRibbonButton(btnRibbonClose, "Close");
            AddRibbonGroup(settingsGroup, "Settings", btnConnectAgent, btnSqlSettings);
            AddRibbonGroup(tasksGroup, "Tasks", btnNewTask, btnEditTask, btnDeleteTask);
            AddRibbonGroup(agentsGroup, "Agents", btnRibbonPingAgent, btnUnregisterAgent, btnReprovisionAgent);
            AddRibbonGroup(snapshotsGroup, "Snapshots", btnViewSnapshot, btnViewTask);
            AddRibbonGroup(runGroup, "Run", gmu, KbRou, chkViewNodes, gmv, btnRunNow, xveFQ, gmw, XiTT);
            AddRibbonGroup(helpGroup, "Help", btnRibbonHelp, btnRibbonUserManual, btnRibbonContactUs, gna, gnb);
            AddRibbonGroup(exitGroup, "Exit", btnRibbonClose);
            homeRibbonTab.Header = "Home";
            mainRibbon.Items.Add(homeRibbonTab);

            // The task tabs: the saved tasks and the snapshots taken; New Task and Edit Task add
            // their wizards as further tabs.
            AddColumns(taskGridView, "Task", "TaskName", "Description", "TaskDescription", "Object", "SharePointObject", "Last Run", "LastRunTime", "Result", "LastRunResult");
            AddColumns(snapshotGridView, "Task", "TaskName", "URL", "URL", "Started", "StartTime", "Ended", "EndTime", "Status", "Status");
            savedTaskList.View = taskGridView;
            snapshotList.View = snapshotGridView;
            taskListLoading.Visibility = Visibility.Hidden;
            snapshotListLoading.Visibility = Visibility.Hidden;
            gnl.Visibility = Visibility.Collapsed;
            Grid taskListGrid = new Grid();
            AddChildren(taskListGrid.Children, savedTaskList, taskListLoading);
            Grid snapshotGrid = new Grid();
            AddChildren(snapshotGrid.Children, snapshotList, gnl, snapshotListLoading);
            tasksTab.Header = "Tasks";
            tasksTab.Content = taskListGrid;
            snapshotsTab.Header = "Snapshots";
            snapshotsTab.Content = snapshotGrid;
            taskTabs.Items.Add(tasksTab);
            taskTabs.Items.Add(snapshotsTab);
            // The wizards (TakeSnapShot, LiveCompare) are pages, which may stand only in a window
            // or a frame: a tab shows its content in a frame.
            FrameworkElementFactory tabFrame = new FrameworkElementFactory(typeof(Frame));
            tabFrame.SetValue(Frame.NavigationUIVisibilityProperty, System.Windows.Navigation.NavigationUIVisibility.Hidden);
            tabFrame.SetBinding(ContentControl.ContentProperty, new System.Windows.Data.Binding("Content") { RelativeSource = System.Windows.Data.RelativeSource.TemplatedParent });
            taskTabs.ContentTemplate = new DataTemplate { VisualTree = tabFrame };
            taskTabsBorder.Child = taskTabs;

            // The running-task log pane, right of the splitter.
            logHeaderText.Text = "Running tasks";
            AddChildren(logHeaderGrid.Children, logHeaderText, gnr, gns);
            logHeaderBorder.Child = logHeaderGrid;
            taskLogList.View = taskLogGridView;
            Grid.SetRow(taskLogList, 1);
            logPaneGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            logPaneGrid.RowDefinitions.Add(new RowDefinition());
            AddChildren(logPaneGrid.Children, logHeaderBorder, taskLogList);
            logPaneBorder.Child = logPaneGrid;
            logSplitter.Width = 5;
            logSplitter.HorizontalAlignment = HorizontalAlignment.Stretch;
            taskPaneGrid.ColumnDefinitions.Add(new ColumnDefinition());
            taskPaneGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            taskPaneGrid.ColumnDefinitions.Add(new ColumnDefinition());
            Grid.SetColumn(logSplitter, 1);
            Grid.SetColumn(logPaneBorder, 2);
            AddChildren(taskPaneGrid.Children, taskTabsBorder, logSplitter, logPaneBorder);

            // The progress bar of a running job and the bottom bar (the log pane's toggle and
            // the side panels of the ribbon's views).
            AddChildren(jobProgressPanel.Children, jobProgressText, jobProgressBar, resizeGrip);
            jobProgressPanel.Visibility = Visibility.Collapsed;
            jobProgressBar.Visibility = Visibility.Collapsed;
            jobProgressBar.Width = 200;
            gnu.Content = "Task Log";
            AddChildren(bottomBar.Children, gnu, gnv, gnw, R62x9, gob, goc, god, goe, gof, gog, goh, KoKYUZ, goi, WSM71, goj, gok);
            importProgressPanel.Visibility = Visibility.Hidden;
            for (int row = 0; row < 4; row++)
            {
                mainWindowGrid.RowDefinitions.Add(new RowDefinition { Height = row == 1 ? new GridLength(1, GridUnitType.Star) : GridLength.Auto });
            }
            Grid.SetRow(taskPaneGrid, 1);
            Grid.SetRow(importProgressPanel, 1);
            Grid.SetRow(jobProgressPanel, 2);
            Grid.SetRow(bottomBar, 3);
            AddChildren(mainWindowGrid.Children, mainRibbon, taskPaneGrid, importProgressPanel, jobProgressPanel, bottomBar);
            AddChildren(windowRootGrid.Children, startScreen, mainWindowGrid);
        }

        private static void AddChildren(UIElementCollection children, params UIElement[] elements)
        {
            foreach (UIElement element in elements)
            {
                children.Add(element);
            }
        }

        private static void SetRibbonButton(RibbonButton button, string label)
        {
            button.Label = label;
        }

        private void AddRibbonGroup(RibbonGroup group, string header, params object[] items)
        {
            group.Header = header;
            homeRibbonTab.Items.Add(group);
            foreach (object item in items)
            {
                group.Items.Add(item);
            }
        }

        private static void AddColumns(GridView view, params string[] headersAndPaths)
        {
            for (int i = 0; i < headersAndPaths.Length; i += 2)
            {
                view.Columns.Add(new GridViewColumn { Header = headersAndPaths[i], DisplayMemberBinding = new System.Windows.Data.Binding(headersAndPaths[i + 1]) });
            }
        }

        /// <summary>The ribbon's application button: opens the backstage (account, help, licence).</summary>
        private void ShowBackstage_Click(object sender, RoutedEventArgs e)
        {
            mainWindowGrid.Visibility = Visibility.Collapsed;
            startScreen.Visibility = Visibility.Visible;
            LoadLicenseInformation();
        }

        /// <summary>New Task: opens the live compare wizard and the snapshot wizard, each in its task tab.</summary>
        private void NewTask_Click(object sender, RoutedEventArgs e)
        {
            LaunchNewTask(TaskType.T301);
            LaunchNewTask(TaskType.T101);
        }

        private void RunTask_Click(object sender, RoutedEventArgs e)
        {
            TaskViewModel objTask = savedTaskList.SelectedItem as TaskViewModel;
            if (objTask != null)
            {
                RunNowTask(objTask.TaskName, objTask.Tag, objTask.TaskDescription);
            }
        }
    }
}
