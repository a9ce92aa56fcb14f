#region Using
#pragma warning disable CS0436
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Properties;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.UserControls;

#endregion

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Interaction logic for MainWindow: the window has no XAML of its own (its elements are built by
    /// MainWindow.Join through Connect); it is Home's base, and a XAML root may not be an
    /// IComponentConnector, so it implements only IStyleConnector.
    /// </summary>
    public partial class MainWindow : Window, IActions, IDisposable, System.Windows.Markup.IStyleConnector
    {
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        public void Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    this.MainWindowControl = ((MainWindow)(target));
                    this.MainWindowControl.Loaded += new System.Windows.RoutedEventHandler(this.Window_Loaded);
                    this.MainWindowControl.Closed += new System.EventHandler(this.MainWindowControl_Closed);
                    return;
                case 2:
                    this.windowRootGrid = ((System.Windows.Controls.Grid)(target));
                    return;
                case 3:
                    this.startScreen = ((System.Windows.Controls.Grid)(target));
                    return;
                case 4:
                    this.btnBackstageBack = ((System.Windows.Controls.Button)(target));

#line 203 "..\..\MainWindow.xaml"
                    this.btnBackstageBack.Click += new System.Windows.RoutedEventHandler(this.btnActAbout_Checked);

#line default
#line hidden
                    return;
                case 5:
                    this.lstActions = ((System.Windows.Controls.ListBox)(target));

#line 211 "..\..\MainWindow.xaml"
                    this.lstActions.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.lstActions_SelectionChanged);

#line default
#line hidden
                    return;
                case 6:
                    this.accountItem = ((System.Windows.Controls.ListBoxItem)(target));
                    return;
                case 7:
                    this.helpItem = ((System.Windows.Controls.ListBoxItem)(target));
                    return;
                case 8:
                    this.exitItem = ((System.Windows.Controls.ListBoxItem)(target));
                    return;
                case 9:
                    this.accountPanel = ((System.Windows.Controls.Grid)(target));
                    return;
                case 10:
                    this.glp = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 11:
                    this.Ua1if = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 12:
                    this.ZBanwZ = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 13:
                    this.wSjHWZ = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 14:
                    this.k50wjZ = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 15:
                    this.accountUserPanel = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 16:
                    this.accountFullNameText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 17:
                    this.accountUserNameText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 18:
                    this.gls = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 19:
                    this.glt = ((System.Windows.Controls.Button)(target));

#line 264 "..\..\MainWindow.xaml"
                    this.glt.Click += new System.Windows.RoutedEventHandler(this.btnLicensing_Click);

#line default
#line hidden
                    return;
                case 20:
                    this.glu = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 21:
                    this.helpPanel = ((System.Windows.Controls.Grid)(target));
                    return;
                case 22:
                    this.btnBackstageHelp = ((System.Windows.Controls.Button)(target));

#line 270 "..\..\MainWindow.xaml"
                    this.btnBackstageHelp.Click += new System.Windows.RoutedEventHandler(this.BtnHelp_Click);

#line default
#line hidden
                    return;
                case 23:
                    this.btnBackstageUserManual = ((System.Windows.Controls.Button)(target));

#line 274 "..\..\MainWindow.xaml"
                    this.btnBackstageUserManual.Click += new System.Windows.RoutedEventHandler(this.btnUserManual_Click);

#line default
#line hidden
                    return;
                case 24:
                    this.btnBackstageContactUs = ((System.Windows.Controls.Button)(target));

#line 278 "..\..\MainWindow.xaml"
                    this.btnBackstageContactUs.Click += new System.Windows.RoutedEventHandler(this.btnContactUs_Click);

#line default
#line hidden
                    return;
                case 25:
                    this.v8cedZ = ((System.Windows.Controls.Button)(target));

#line 282 "..\..\MainWindow.xaml"
                    this.v8cedZ.Click += new System.Windows.RoutedEventHandler(this.btnBuyNow_Click);

#line default
#line hidden
                    return;
                case 26:
                    this.glx = ((System.Windows.Controls.Grid)(target));
                    return;
                case 27:
                    this.Pqbo2Z = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 28:
                    this.gly = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 29:
                    this.glz = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 30:
                    this.programFilesPathText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 31:
                    this.gmb = ((System.Windows.Controls.Button)(target));

#line 298 "..\..\MainWindow.xaml"
                    this.gmb.Click += new System.Windows.RoutedEventHandler(this.btnBackupFolder_Click);

#line default
#line hidden
                    return;
                case 32:
                    this.userDataPathText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 33:
                    this.gmd = ((System.Windows.Controls.Button)(target));

#line 302 "..\..\MainWindow.xaml"
                    this.gmd.Click += new System.Windows.RoutedEventHandler(this.btnBackupFolder_Click);

#line default
#line hidden
                    return;
                case 34:
                    this.copyrightText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 35:
                    this.gmf = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 36:
                    this.gmg = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 37:
                    this.gmh = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 38:
                    this.CsvFileLocationBrowse = ((System.Windows.Controls.Button)(target));

#line 315 "..\..\MainWindow.xaml"
                    this.CsvFileLocationBrowse.Click += new System.Windows.RoutedEventHandler(this.CsvFileLocationBrowse_Click);

#line default
#line hidden
                    return;
                case 39:
                    this.mainWindowGrid = ((System.Windows.Controls.Grid)(target));
                    return;
                case 40:
                    this.mainRibbon = ((Microsoft.Windows.Controls.Ribbon.Ribbon)(target));
                    return;
                case 42:
                    this.homeRibbonTab = ((Microsoft.Windows.Controls.Ribbon.RibbonTab)(target));
                    return;
                case 43:
                    this.settingsGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 44:
                    this.btnConnectAgent = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 335 "..\..\MainWindow.xaml"
                    this.btnConnectAgent.Click += new System.Windows.RoutedEventHandler(this.Action_ConnectAgent);

#line default
#line hidden
                    return;
                case 45:
                    this.btnSqlSettings = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 339 "..\..\MainWindow.xaml"
                    this.btnSqlSettings.Click += new System.Windows.RoutedEventHandler(this.Action_SqlSetting);

#line default
#line hidden
                    return;
                case 46:
                    this.tasksGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 47:
                    this.btnNewTask = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 344 "..\..\MainWindow.xaml"
                    this.btnNewTask.Click += new System.Windows.RoutedEventHandler(this.NewTask_Click);

#line default
#line hidden
                    return;
                case 48:
                    this.btnEditTask = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 348 "..\..\MainWindow.xaml"
                    this.btnEditTask.Click += new System.Windows.RoutedEventHandler(this.GwmbtnEditTask_Click);

#line default
#line hidden
                    return;
                case 49:
                    this.btnDeleteTask = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 352 "..\..\MainWindow.xaml"
                    this.btnDeleteTask.Click += new System.Windows.RoutedEventHandler(this.btnDeleteTask_Click);

#line default
#line hidden
                    return;
                case 50:
                    this.agentsGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 51:
                    this.btnRibbonPingAgent = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 357 "..\..\MainWindow.xaml"
                    this.btnRibbonPingAgent.Click += new System.Windows.RoutedEventHandler(this.pingAgent_Click);

#line default
#line hidden
                    return;
                case 52:
                    this.btnUnregisterAgent = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 361 "..\..\MainWindow.xaml"
                    this.btnUnregisterAgent.Click += new System.Windows.RoutedEventHandler(this.unregisterAgent_Click);

#line default
#line hidden
                    return;
                case 53:
                    this.btnReprovisionAgent = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 365 "..\..\MainWindow.xaml"
                    this.btnReprovisionAgent.Click += new System.Windows.RoutedEventHandler(this.reprovisionAgent_Click);

#line default
#line hidden
                    return;
                case 54:
                    this.snapshotsGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 55:
                    this.btnViewSnapshot = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 370 "..\..\MainWindow.xaml"
                    this.btnViewSnapshot.Click += new System.Windows.RoutedEventHandler(this.LaunchViewSnapShot);

#line default
#line hidden
                    return;
                case 56:
                    this.btnViewTask = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 374 "..\..\MainWindow.xaml"
                    this.btnViewTask.Click += new System.Windows.RoutedEventHandler(this.ViewSnapshotTaskNode_Click);

#line default
#line hidden
                    return;
                case 57:
                    this.runGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 58:
                    this.gmu = ((System.Windows.Controls.CheckBox)(target));

#line 379 "..\..\MainWindow.xaml"
                    this.gmu.Click += new System.Windows.RoutedEventHandler(this.CboxViewNodes_Checked);

#line default
#line hidden
                    return;
                case 59:
                    this.KbRou = ((System.Windows.Controls.CheckBox)(target));

#line 380 "..\..\MainWindow.xaml"
                    this.KbRou.Click += new System.Windows.RoutedEventHandler(this.CboxViewNodes_Checked);

#line default
#line hidden
                    return;
                case 60:
                    this.chkViewNodes = ((System.Windows.Controls.CheckBox)(target));

#line 381 "..\..\MainWindow.xaml"
                    this.chkViewNodes.Click += new System.Windows.RoutedEventHandler(this.CboxViewNodes_Checked);

#line default
#line hidden
                    return;
                case 61:
                    this.gmv = ((System.Windows.Controls.CheckBox)(target));

#line 382 "..\..\MainWindow.xaml"
                    this.gmv.Click += new System.Windows.RoutedEventHandler(this.CboxViewNodes_Checked);

#line default
#line hidden
                    return;
                case 62:
                    this.btnRunNow = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 385 "..\..\MainWindow.xaml"
                    this.btnRunNow.Click += new System.Windows.RoutedEventHandler(this.RunTask_Click);

#line default
#line hidden
                    return;
                case 63:
                    this.xveFQ = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 389 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 64:
                    this.gmw = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 393 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 65:
                    this.XiTT = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 397 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 66:
                    this.helpGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 67:
                    this.btnRibbonHelp = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 402 "..\..\MainWindow.xaml"
                    this.btnRibbonHelp.Click += new System.Windows.RoutedEventHandler(this.BtnHelp_Click);

#line default
#line hidden
                    return;
                case 68:
                    this.btnRibbonUserManual = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 406 "..\..\MainWindow.xaml"
                    this.btnRibbonUserManual.Click += new System.Windows.RoutedEventHandler(this.btnUserManual_Click);

#line default
#line hidden
                    return;
                case 69:
                    this.btnRibbonContactUs = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 410 "..\..\MainWindow.xaml"
                    this.btnRibbonContactUs.Click += new System.Windows.RoutedEventHandler(this.btnContactUs_Click);

#line default
#line hidden
                    return;
                case 70:
                    this.gna = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 414 "..\..\MainWindow.xaml"
                    this.gna.Click += new System.Windows.RoutedEventHandler(this.btnBuyNow_Click);

#line default
#line hidden
                    return;
                case 71:
                    this.gnb = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 418 "..\..\MainWindow.xaml"
                    this.gnb.Click += new System.Windows.RoutedEventHandler(this.btnLicensing_Click);

#line default
#line hidden
                    return;
                case 72:
                    this.exitGroup = ((Microsoft.Windows.Controls.Ribbon.RibbonGroup)(target));
                    return;
                case 73:
                    this.btnRibbonClose = ((Microsoft.Windows.Controls.Ribbon.RibbonButton)(target));

#line 423 "..\..\MainWindow.xaml"
                    this.btnRibbonClose.Click += new System.Windows.RoutedEventHandler(this.tsbtnClose_Click);

#line default
#line hidden
                    return;
                case 74:
                    this.taskPaneGrid = ((System.Windows.Controls.Grid)(target));
                    return;
                case 75:
                    this.taskTabsBorder = ((System.Windows.Controls.Border)(target));
                    return;
                case 76:
                    this.taskTabs = ((System.Windows.Controls.TabControl)(target));

#line 437 "..\..\MainWindow.xaml"
                    this.taskTabs.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.tabctrl_SelectionChanged);

#line default
#line hidden
                    return;
                case 77:
                    this.tasksTab = ((System.Windows.Controls.TabItem)(target));
                    return;
                case 78:

#line 447 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 79:
                    this.savedTaskList = ((System.Windows.Controls.ListView)(target));

#line 449 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 450 "..\..\MainWindow.xaml"
                    this.savedTaskList.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.GwmbtnEditTask_Click);

#line default
#line hidden
                    return;
                case 80:
                    this.taskGridView = ((System.Windows.Controls.GridView)(target));
                    return;
                case 81:
                    this.taskListLoading = ((Pelvera.SPInsight.UserControls.Loading)(target));
                    return;
                case 82:
                    this.snapshotsTab = ((System.Windows.Controls.TabItem)(target));
                    return;
                case 83:

#line 468 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 84:
                    this.snapshotList = ((System.Windows.Controls.ListView)(target));

#line 470 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 471 "..\..\MainWindow.xaml"
                    this.snapshotList.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.LaunchViewSnapShot);

#line default
#line hidden
                    return;
                case 85:
                    this.snapshotGridView = ((System.Windows.Controls.GridView)(target));
                    return;
                case 86:
                    this.gnl = ((System.Windows.Controls.ListView)(target));
                    return;
                case 87:
                    this.snapshotListLoading = ((Pelvera.SPInsight.UserControls.Loading)(target));
                    return;
                case 88:
                    this.logSplitter = ((System.Windows.Controls.GridSplitter)(target));
                    return;
                case 89:
                    this.logPaneBorder = ((System.Windows.Controls.Border)(target));
                    return;
                case 90:
                    this.logPaneGrid = ((System.Windows.Controls.Grid)(target));
                    return;
                case 91:
                    this.logHeaderBorder = ((System.Windows.Controls.Border)(target));
                    return;
                case 92:
                    this.logHeaderGrid = ((System.Windows.Controls.Grid)(target));
                    return;
                case 93:
                    this.logHeaderText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 94:
                    this.gnr = ((System.Windows.Controls.Button)(target));

#line 515 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 95:
                    this.gns = ((System.Windows.Controls.Button)(target));

#line 518 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 96:
                    this.taskLogList = ((System.Windows.Controls.ListView)(target));

#line 523 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 524 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 97:
                    this.taskLogGridView = ((System.Windows.Controls.GridView)(target));
                    return;
                case 99:
                    this.bottomBar = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 100:
                    this.gnu = ((System.Windows.Controls.Primitives.ToggleButton)(target));

#line 541 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 542 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 543 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 544 "..\..\MainWindow.xaml"
                    this.gnu.Checked += new System.Windows.RoutedEventHandler(this.BuyNow_Checked);

#line default
#line hidden

#line 546 "..\..\MainWindow.xaml"
                    this.gnu.Unchecked += new System.Windows.RoutedEventHandler(this.btnFLAbout_Checked);

#line default
#line hidden
                    return;
                case 101:
                    this.gnv = ((System.Windows.Controls.Primitives.ToggleButton)(target));

#line 568 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 569 "..\..\MainWindow.xaml"

#line default
#line hidden

#line 570 "..\..\MainWindow.xaml"

#line default
#line hidden
                    return;
                case 102:
                    this.gnw = ((System.Windows.Controls.Primitives.ToggleButton)(target));
                    return;
                case 103:
                    this.R62x9 = ((System.Windows.Controls.Primitives.ToggleButton)(target));
                    return;
                case 104:
                    this.importProgressPanel = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 105:
                    this.jobProgressPanel = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 106:
                    this.jobProgressText = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 107:
                    this.jobProgressBar = ((System.Windows.Controls.ProgressBar)(target));
                    return;
                case 108:
                    this.resizeGrip = ((System.Windows.Controls.Primitives.ResizeGrip)(target));
                    return;
                case 109:
                    this.gob = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 110:
                    this.goc = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 111:
                    this.god = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 112:
                    this.goe = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 113:
                    this.gof = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 114:
                    this.gog = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 115:
                    this.goh = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 116:
                    this.KoKYUZ = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 117:
                    this.goi = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 118:
                    this.WSM71 = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 119:
                    this.goj = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 120:
                    this.gok = ((System.Windows.Controls.DockPanel)(target));
                    return;
            }
            this.ihO4r = true;
        }

        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 41:

#line 331 "..\..\MainWindow.xaml"
                    ((System.Windows.Controls.Primitives.ToggleButton)(target)).Click += new System.Windows.RoutedEventHandler(this.ShowBackstage_Click);

#line default
#line hidden
                    break;
                case 98:

#line 528 "..\..\MainWindow.xaml"
                    ((System.Windows.Controls.Image)(target)).MouseLeftButtonUp += new System.Windows.Input.MouseButtonEventHandler(this.SendSnapshot_Click);

#line default
#line hidden
                    break;
            }
        }
        #region Start Search

        /// <summary>
        /// Method Helps to view the progress bar 
        /// </summary>
        private void StartSearchDisplay()
        {
            this.savedTaskList.Visibility = System.Windows.Visibility.Hidden;
            this.taskListLoading.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Method Helps to view the result section 
        /// </summary>
        private void StopSearchDisplay()
        {
            this.savedTaskList.Visibility = System.Windows.Visibility.Visible;
            this.taskListLoading.Visibility = System.Windows.Visibility.Hidden;
        }
        #endregion

        #region Search Execution
        private void StartExecutionDisplay()
        {
            this.snapshotList.Visibility = System.Windows.Visibility.Hidden;
            this.snapshotListLoading.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Method Helps to view the result section
        /// </summary>
        private void StopExecutionDisplay()
        {
            this.snapshotList.Visibility = System.Windows.Visibility.Visible;
            this.snapshotListLoading.Visibility = System.Windows.Visibility.Hidden;
            if (this.snapshotList.Items.Count > 0)
            {
                this.snapshotList.SelectedItem = this.snapshotList.Items[0];
            }
        }
        #endregion

        #region Import

        private void openProgressDisplay()
        {
            savedTaskList.Visibility = System.Windows.Visibility.Hidden;
            importProgressPanel.Visibility = System.Windows.Visibility.Visible;
            Loading loading = new Loading();
            importProgressPanel.Children.Clear();
            importProgressPanel.Children.Insert(0, loading);
        }

        private void closeProgressDisplay()
        {
            savedTaskList.Visibility = System.Windows.Visibility.Visible;
            importProgressPanel.Visibility = System.Windows.Visibility.Hidden;
        }

        #endregion

        /// <summary>
        /// CheckLicenseAsync
        /// </summary>
        private async Task CheckLicenseAsync()
        {
            if (Product.LicenseType == "0" ||
                Product.LicenseType == "1" ||
                Product.LicenseType == "3" ||
                Product.IsEvalPeriodExpired)
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)delegate
                {
                });
                System.Windows.Application.Current.Shutdown();
            }
            else
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke((Action)delegate
                {
                });
                EvalChecker.CheckEval(false, true, Properties.Resources.spinsight, true);
            }
        }
    }
}
#pragma warning restore CS0436
