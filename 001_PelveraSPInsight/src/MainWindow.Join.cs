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
        /// Puts the connected elements in their places: the root grid (wqATiZ) holds the start
        /// screen (gll: back button, the Account/Help/Exit list and their panels) and the main
        /// grid (gmj: the ribbon, the task tabs beside the running-task log pane, the progress
        /// bar and the bottom bar). Home shows the root grid in its window.
        /// </summary>
        private void LayOutElements()
        {
            glm.Name = "Account";
            glm.Content = "Account";
            w63GrZ.Name = "Help";
            w63GrZ.Content = "Help";
            gln.Name = "Exit";
            gln.Content = "Exit";
            J0dxS.Content = "Back";
            rHJVz.Items.Add(glm);
            rHJVz.Items.Add(w63GrZ);
            rHJVz.Items.Add(gln);
            StackPanel startMenu = new StackPanel { Width = 160 };
            startMenu.Children.Add(J0dxS);
            startMenu.Children.Add(rHJVz);
            AddChildren(glq.Children, glr, hkrRBZ);
            glt.Content = "Licensing";
            gls.Children.Add(glt);
            AddChildren(Ua1if.Children, ZBanwZ, wSjHWZ, k50wjZ, glq, gls, glu);
            glp.Children.Add(Ua1if);
            glo.Children.Add(glp);
            j1n1TZ.Content = "Help";
            ecL0NZ.Content = "User Manual";
            glw.Content = "Contact Us";
            v8cedZ.Content = "Buy Now";
            StackPanel helpButtons = new StackPanel();
            AddChildren(helpButtons.Children, j1n1TZ, ecL0NZ, glw, v8cedZ);
            glv.Children.Add(helpButtons);
            AddChildren(gmf.Children, gmg, gmh, gmi);
            StackPanel generalSettings = new StackPanel();
            AddChildren(generalSettings.Children, Pqbo2Z, gly, glz, gma, gmb, gmc, gmd, gme, gmf);
            glx.Children.Add(generalSettings);
            glv.Visibility = Visibility.Collapsed;
            glx.Visibility = Visibility.Collapsed;
            DockPanel startPanels = new DockPanel();
            DockPanel.SetDock(startMenu, Dock.Left);
            AddChildren(startPanels.Children, startMenu, glo, glv, glx);
            gll.Children.Add(startPanels);
            gll.Visibility = Visibility.Collapsed;

            // The ribbon: one tab of groups, each button labelled by the job of its handler.
            SetRibbonButton(gmm, "Connect Agent");
            SetRibbonButton(Srx4o, "SQL Settings");
            SetRibbonButton(gmo, "New Task");
            SetRibbonButton(gmp, "Edit Task");
            SetRibbonButton(gmq, "Delete Task");
            SetRibbonButton(gmr, "Ping Agent");
            SetRibbonButton(bSwE5, "Unregister Agent");
            SetRibbonButton(ayan2, "Reprovision Agent");
            SetRibbonButton(gms, "View Snapshot");
            SetRibbonButton(gmt, "View Task");
            SetRibbonButton(kWYXaZ, "Run Now");
            SetRibbonButton(CZlzp, "Help");
            SetRibbonButton(gmy, "User Manual");
            SetRibbonButton(gmz, "Contact Us");
            SetRibbonButton(gna, "Buy Now");
            SetRibbonButton(gnb, "Licensing");
            SetRibbonButton(pTFyE, "Close");
            AddRibbonGroup(gml, "Settings", gmm, Srx4o);
            AddRibbonGroup(gmn, "Tasks", gmo, gmp, gmq);
            AddRibbonGroup(vCv01Z, "Agents", gmr, bSwE5, ayan2);
            AddRibbonGroup(mvl3I, "Snapshots", gms, gmt);
            AddRibbonGroup(R9Hrh, "Run", gmu, KbRou, mOgDO, gmv, kWYXaZ, xveFQ, gmw, XiTT);
            AddRibbonGroup(gmx, "Help", CZlzp, gmy, gmz, gna, gnb);
            AddRibbonGroup(hEpCSZ, "Exit", pTFyE);
            ipyIvZ.Header = "Home";
            gmk.Items.Add(ipyIvZ);

            // The task tabs: the saved tasks and the snapshots taken; New Task and Edit Task add
            // their wizards as further tabs.
            AddColumns(gnh, "Task", "TaskName", "Description", "TaskDescription", "Object", "SharePointObject", "Last Run", "LastRunTime", "Result", "LastRunResult");
            AddColumns(gnk, "Task", "TaskName", "URL", "URL", "Started", "StartTime", "Ended", "EndTime", "Status", "Status");
            gng.View = gnh;
            gnj.View = gnk;
            py3S7.Visibility = Visibility.Hidden;
            gnm.Visibility = Visibility.Hidden;
            gnl.Visibility = Visibility.Collapsed;
            Grid taskListGrid = new Grid();
            AddChildren(taskListGrid.Children, gng, py3S7);
            Grid snapshotGrid = new Grid();
            AddChildren(snapshotGrid.Children, gnj, gnl, gnm);
            gnf.Header = "Tasks";
            gnf.Content = taskListGrid;
            gni.Header = "Snapshots";
            gni.Content = snapshotGrid;
            gne.Items.Add(gnf);
            gne.Items.Add(gni);
            // The wizards (TakeSnapShot, LiveCompare) are pages, which may stand only in a window
            // or a frame: a tab shows its content in a frame.
            FrameworkElementFactory tabFrame = new FrameworkElementFactory(typeof(Frame));
            tabFrame.SetValue(Frame.NavigationUIVisibilityProperty, System.Windows.Navigation.NavigationUIVisibility.Hidden);
            tabFrame.SetBinding(ContentControl.ContentProperty, new System.Windows.Data.Binding("Content") { RelativeSource = System.Windows.Data.RelativeSource.TemplatedParent });
            gne.ContentTemplate = new DataTemplate { VisualTree = tabFrame };
            gnd.Child = gne;

            // The running-task log pane, right of the splitter.
            gnq.Text = "Running tasks";
            AddChildren(gnp.Children, gnq, gnr, gns);
            Xsh7q.Child = gnp;
            TzQ18Z.View = gnt;
            Grid.SetRow(TzQ18Z, 1);
            YD3st.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            YD3st.RowDefinitions.Add(new RowDefinition());
            AddChildren(YD3st.Children, Xsh7q, TzQ18Z);
            gno.Child = YD3st;
            gnn.Width = 5;
            gnn.HorizontalAlignment = HorizontalAlignment.Stretch;
            gnc.ColumnDefinitions.Add(new ColumnDefinition());
            gnc.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            gnc.ColumnDefinitions.Add(new ColumnDefinition());
            Grid.SetColumn(gnn, 1);
            Grid.SetColumn(gno, 2);
            AddChildren(gnc.Children, gnd, gnn, gno);

            // The progress bar of a running job and the bottom bar (the log pane's toggle and
            // the side panels of the ribbon's views).
            AddChildren(gny.Children, gnz, goa, irqRrZ);
            gny.Visibility = Visibility.Collapsed;
            goa.Visibility = Visibility.Collapsed;
            goa.Width = 200;
            gnu.Content = "Task Log";
            AddChildren(qevxY.Children, gnu, gnv, gnw, R62x9, gob, goc, god, goe, gof, gog, goh, KoKYUZ, goi, WSM71, goj, gok);
            gnx.Visibility = Visibility.Hidden;
            for (int row = 0; row < 4; row++)
            {
                gmj.RowDefinitions.Add(new RowDefinition { Height = row == 1 ? new GridLength(1, GridUnitType.Star) : GridLength.Auto });
            }
            Grid.SetRow(gnc, 1);
            Grid.SetRow(gnx, 1);
            Grid.SetRow(gny, 2);
            Grid.SetRow(qevxY, 3);
            AddChildren(gmj.Children, gmk, gnc, gnx, gny, qevxY);
            AddChildren(wqATiZ.Children, gll, gmj);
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
            ipyIvZ.Items.Add(group);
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
            gmj.Visibility = Visibility.Collapsed;
            gll.Visibility = Visibility.Visible;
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
            TaskViewModel objTask = gng.SelectedItem as TaskViewModel;
            if (objTask != null)
            {
                RunNowTask(objTask.TaskName, objTask.Tag, objTask.TaskDescription);
            }
        }
    }
}
