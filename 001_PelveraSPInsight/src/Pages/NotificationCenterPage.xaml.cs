/*
 * Shows the stored notification rows in a list, lets the user open or delete them, and sends an
 * opened notification to the matching screen of the main Home window. LoadNotification reads every
 * notification row through a new data context, binds the rows to lstReports, switches the
 * empty-state grid, and copies the row count into the third menu entry's task count.
 * Double-clicking a row or pressing its text goes through ShowNotificationReport. That method
 * either opens an exported file or published URL, moves Home's frames to a report page chosen by
 * the report type code, or prepares a connect screen. Unless the type is "Email", the row is then
 * deleted and the list reloaded. State is shared with Home through Application.Current.MainWindow,
 * which many methods here cast to Home.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using System.Windows.Threading;
using System.Windows.Media.Animation;
using System.Diagnostics;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application;
using System.Timers;
using Pelvera.SPInsight;
using System.IO;
using System.Windows.Interop;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for NotificationCenterPage.xaml
    /// </summary>
    public partial class NotificationCenterPage : Page
    {
        public NotificationCenterPage()
        {           
            InitializeComponent();          
        }

        /// <summary>
        /// Report category read by Description to choose its heading text.
        /// </summary>
        internal ReportType _ReportType;

        /// <summary>
        /// Holds the last heading Description produced and starts empty. If _ReportType matches
        /// none of the six branches, the getter returns whatever this already holds.
        /// </summary>
        internal string _Description = string.Empty;

        /// <summary>
        /// Recomputes the heading from _ReportType on every read and stores it in _Description
        /// before returning it; for example, ReportType.PR yields "Policy Reports".
        /// </summary>
        public string Description
        {
            get
            {
                if (_ReportType == ReportType.AC)
                {
                    _Description = "Audit and Compliance";
                }
                else if (_ReportType == ReportType.SR)
                {
                    _Description = "Security Reports";
                }
                else if (_ReportType == ReportType.PR)
                {
                    _Description = "Policy Reports";
                }
                else if (_ReportType == ReportType.UR)
                {
                    _Description = "Usage Reports";
                }
                else if (_ReportType == ReportType.CR)
                {
                    _Description = "Configuration Reports";
                }
                else if (_ReportType == ReportType.IR)
                {
                    _Description = "Inventory Reports";
                }

                return _Description;
            }
        }

        /// <summary>
        /// Runs on every resize of the list, so the column widths follow its new width.
        /// </summary>
        private void ListView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetlstSPContentViewColumnWidth();
        }

        /// <summary>
        /// Gives each GridView column one sixth of the list's current width; for example, a list
        /// 900 wide gets columns of 150. A width of zero, as before layout, is skipped so the
        /// columns are not set to zero. Any exception, such as a View that is not a GridView, is
        /// logged and swallowed.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                double width = this.lstReports.ActualWidth;

                if (width > 0)
                {
                    for (int count = 0; count < ((GridView)this.lstReports.View).Columns.Count; count++)
                    {
                        ((GridView)this.lstReports.View).Columns[count].Width = width / 6;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }

        /// <summary>
        /// Does nothing unless a connection string is configured and Home's SQL password check
        /// passes; otherwise the list keeps its previous contents. The rows are copied into a List
        /// before the context is disposed, so the bound items remain usable after the using block
        /// ends.
        /// </summary>
        internal void LoadNotification()
        {
            try
            {
                int lstCount = 0;
                Home homeWindow = (Home)Application.Current.MainWindow;
                DBConnectionString dbConnString = new DBConnectionString();                
                if (dbConnString.GetConnectionString() != "" && homeWindow.CheckPasswordForSql())
                {
                    using (SharePointContext context = new SharePointContext(dbConnString.GetConnectionString()))
                    {
                        List<Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter> itemSource = context.NotificationCenters.AsEnumerable().ToList();
                        lstReports.ItemsSource = itemSource;
                        // Forces the view to redraw even if the new source holds the same items.
                        lstReports.Items.Refresh();
                        lstCount = itemSource.Count();
                        if (itemSource != null)
                        {
                            // With zero rows the placeholder grid is shown; lstReports' own
                            // visibility is not changed in that branch.
                            if (lstCount == 0)
                            {
                                grdNoNotification.Visibility = System.Windows.Visibility.Visible;
                            }
                            else
                            {
                                lstReports.Visibility = System.Windows.Visibility.Visible;
                                grdNoNotification.Visibility = System.Windows.Visibility.Collapsed;
                            }
                        }
                        // Menu entry index 2 carries the notification total. Both Menu and its
                        // inner list are checked first, so loading works before the menu exists.
                        if (homeWindow.Menu != null &&  homeWindow.Menu.Menu != null)
                        {
                            homeWindow.Menu.Menu[2].TaskCount = lstCount;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }

        /// <summary>
        /// Reloads from the database each time the page raises Loaded.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            LoadNotification();
        }

        /// <summary>
        /// The back button also just reloads the list and the menu count.
        /// </summary>
        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            LoadNotification();
        }

        /// <summary>
        /// Opens the selected row; no selection, or a selection that is not a notification row, is
        /// ignored.
        /// </summary>
        private void TaskRunningListViewItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notifyCenter = lstReports.SelectedItem as Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter;
                if (notifyCenter != null)
                {
                    ShowNotificationReport(notifyCenter);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }
        
        /// <summary>
        /// Proceeds only when at least one row is selected; RemoveAllNotification then deletes
        /// exactly the selected rows.
        /// </summary>
        private void delete_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (lstReports.SelectedItems.Count > 0)
                {
                    RemoveAllNotification();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }

        /// <summary>
        /// Cuts Home's breadcrumb trail back to its first four entries, walking from the end so
        /// each removal doesn't shift the indexes still to visit; for example, seven entries lose
        /// indexes 6, 5 and then 4. Fewer than five entries leave the trail unchanged.
        /// </summary>
        private void RemoveIncompleteBreadCrumb()
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            if (homeWindow.breadCrumbList.Count > 4)
            {
                for (int i = homeWindow.breadCrumbList.Count - 1; i >= 4; i--)
                {
                    BreadcrumbModel remove = homeWindow.breadCrumbList[i];
                    if (remove != null)
                    {
                        homeWindow.breadCrumbList.Remove(remove);
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the row whose uniqueId matches the given notification, saves, and then reloads
        /// the list and menu count through LoadNotification. It has no catch and does not check the
        /// SQL password, so exceptions reach the caller.
        /// </summary>
        public void RemoveNotificationFromDataBase(Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notification)
        {
            DBConnectionString dbConnString = new DBConnectionString();                
            using (SharePointContext context = new SharePointContext(dbConnString.GetConnectionString()))
            {
                Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notify = context.NotificationCenters.Where(m => m.uniqueId == notification.uniqueId).FirstOrDefault();
                context.NotificationCenters.Remove(notify);
                context.SaveChanges();
            }
            LoadNotification();
        }


        /// <summary>
        /// Works on Home's in-memory notification collection rather than the database. It removes
        /// center and lowers the menu count and badge count by one. When IsNotificationNeedToRemove
        /// is true, it also removes the last matching "Report Started" entry, and both counts drop
        /// once more for it.
        /// </summary>
        public void RemoveNotification(NotificationCenter center, bool IsNotificationNeedToRemove)
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            if (homeWindow.NotificationCenter.Count > 0 && center !=null)
            {
                // The match needs the same report name and report type with status "Report
                // Started". LastOrDefault takes the latest such entry, and the lookup runs before
                // center is removed.
                NotificationCenter notificationCenter2 = homeWindow.NotificationCenter.Where(m => ((m.ReportName == center.ReportName) && (m.ReportType == center.ReportType) && (m.ReportStatus == "Report Started"))).LastOrDefault();
                homeWindow.NotificationCenter.Remove(center);
                if (IsNotificationNeedToRemove && notificationCenter2 !=null)
                {
                    homeWindow.NotificationCenter.Remove(notificationCenter2);
                    if (homeWindow.Menu != null && homeWindow.Menu.Menu != null)
                    {
                        homeWindow.Menu.Menu[2].TaskCount -= 1;
                    }

                    if (homeWindow.NotifyCenterCount.Count > 0)
                    {
                        homeWindow.NotifyCenterCount[0].TaskCount = homeWindow.NotifyCenterCount[0].TaskCount - 1;
                    }
                }
            }

            // This decrement runs whether or not center was found or the collection was empty.
            if (homeWindow.Menu != null && homeWindow.Menu.Menu != null)
            {
                homeWindow.Menu.Menu[2].TaskCount -= 1;
            }

            // The badge stays visible only while its count is above zero; for example, a count of
            // 1 drops to 0 and the badge collapses.
            if (homeWindow.NotifyCenterCount.Count > 0)
            {
                homeWindow.NotifyCenterCount[0].TaskCount = homeWindow.NotifyCenterCount[0].TaskCount - 1;

                if (homeWindow.NotifyCenterCount[0].TaskCount > 0)
                {
                    homeWindow.NotifyCenterCount[0].Visible = System.Windows.Visibility.Visible;
                }
                else
                {
                    homeWindow.NotifyCenterCount[0].Visible = System.Windows.Visibility.Collapsed;
                }
            }
       }

        /// <summary>
        /// Shows the ConfirmClose dialog modally with the given message and returns the Result the
        /// dialog exposes once it closes.
        /// </summary>
        public MessageBoxResult CloseAction(string message)
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            WindowInteropHelper helper = null;
            MessageBoxResult result = MessageBoxResult.None;
            ConfirmClose taskCloseWindow = new ConfirmClose();
            // Setting the native owner to Home's window handle keeps the modal dialog above Home.
            helper = new WindowInteropHelper(taskCloseWindow);
            helper.Owner = new WindowInteropHelper(homeWindow).Handle;
            taskCloseWindow.txtMessage.Text = message;
            taskCloseWindow.ShowDialog();
            result = taskCloseWindow.Result;
            return result;
        }

        /// <summary>
        /// Deletes each selected row through one shared context and saves after every row. Rows
        /// saved before a failure stay deleted. On failure the catch logs the error and
        /// LoadNotification is not reached.
        /// </summary>
        public void RemoveAllNotification()
        {
            try
            {
                DBConnectionString dbConnString = new DBConnectionString();
                using (SharePointContext context = new SharePointContext(dbConnString.GetConnectionString()))
                {
                    // The live SelectedItems collection is read directly. Only the database
                    // changes inside the loop; the ItemsSource is replaced afterwards by
                    // LoadNotification.
                    System.Collections.IList notifications = lstReports.SelectedItems;

                    foreach (Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notifcation in notifications)
                    {
                        Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter deleteNotifiction = context.NotificationCenters.Where(m => m.uniqueId == notifcation.uniqueId).FirstOrDefault();
                        context.NotificationCenters.Remove(deleteNotifiction);
                        context.SaveChanges();
                    }
                }
                LoadNotification();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }
        
        
        /// <summary>
        /// Sets Home.CurrentTask first, even for the placeholder row. It then branches on
        /// NotificationType. "Export" opens the exported file, "Publish" opens PublishPath as a
        /// URI, and any other type navigates by report type unless it is "Email". Both the Export
        /// and Publish branches have their own catch, so their failures still reach the deletion at
        /// the end. Exceptions from the navigation branch are not caught here and skip that
        /// deletion.
        /// </summary>
        private void ShowNotificationReport(Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter center)
        {
            Home homeWindow = (Home)Application.Current.MainWindow;
            homeWindow.CurrentTask = center;           
            // The "No Notifications Found" row returns before anything else, so it is never opened
            // or deleted.
            if (center.ReportName == "No Notifications Found")
            {
                return;
            }           
            string tempJobId = "";            
            tempJobId = center.JobId;

            if (center.NotificationType == "Export")
            {
                try
                {
                    //Check if exported report exists
                    string notifyExportPath = center.exportPath;
                    // A missing file is skipped silently; the notification is still deleted below.
                    if (File.Exists(notifyExportPath))
                    {
                        ProcessStartInfo startInfo = new ProcessStartInfo(notifyExportPath);
                        Process.Start(startInfo);
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "Export", "Bd_Click", ex.Message);
                }
            }
            else if (center.NotificationType == "Publish")
            {
                try
                {
                    // The Uri constructor throws on a relative or malformed PublishPath; the error
                    // is logged and the notification is still deleted below.
                    Uri notifyPublishPath = new Uri(center.PublishPath);
                    Process.Start(new ProcessStartInfo(notifyPublishPath.AbsoluteUri));
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "publishTextBlock_MouseLeftButtonDown", ex.Message);
                }
            }
            else
            {
                // Report type "T301" goes to the compare view under objHome; other non-email types
                // go to the report design page under objHome1. Email notifications skip all
                // navigation.
                if (center.ReportType == "T301" && center.NotificationType != "Email")
                {
                    if (homeWindow.objHome != null)
                    {
                        // Unless the menu already sits at index 2, the compare page is created
                        // once if missing, navigated to, and its breadcrumb is added and then
                        // passed to RemoveBreadcrumb.
                        if (homeWindow.objHome.cmbSPMenu.SelectedIndex != 2)
                        {
                            if (homeWindow.objHome.taskCompareViewPage == null)
                            {
                                homeWindow.objHome.manager = LiveCompareSettings.CreateInstance(center.ReportName, TaskType.T301.ToString(), Pelvera.SPInsight.Core.TaskManagerBase.TasksFolderPath);
                                homeWindow.objHome.taskCompareViewPage = new Pelvera.SPInsight.LiveCompare(homeWindow.objHome.manager, false);
                            }
                            homeWindow.objHome.newframe.Navigate(homeWindow.objHome.taskCompareViewPage);
                            homeWindow.AddBreadcrumb(homeWindow.objHome.taskCompareViewPage.Title, homeWindow.objHome.taskCompareViewPage.Name, null);
                            homeWindow.RemoveBreadcrumb(homeWindow.objHome.taskCompareViewPage.Title);
                           
                        }
                        // Switches the compare page to state index 1 and builds a result view for
                        // this report and job id. The result frame is navigated only when a
                        // manageTaskWindow exists.
                        if (homeWindow.objHome.taskCompareViewPage != null)
                        {
                            homeWindow.objHome.taskCompareViewPage.CompareState.SelectedIndex = 1;
                            homeWindow.objHome.taskCompareViewPage.compareViewResult = new CompareViewResult(homeWindow.objHome.taskCompareViewPage, center.ReportName, "T301", tempJobId);
                            if (homeWindow.objHome.taskCompareViewPage.manageTaskWindow != null)
                            {
                                homeWindow.objHome.taskCompareViewPage.manageTaskWindow.CompareViewResult(center.ReportName, tempJobId, "T301");
                                homeWindow.objHome.taskCompareViewPage.CompareViewResultFrame.Navigate(homeWindow.objHome.taskCompareViewPage.compareViewResult);
                            }
                        }
                    }
                }
              
                else if (center.NotificationType != "Email")
                {
                    // Shows objHome1 in Home's main frame and makes sure reportDesignPage exists.
                    // An existing page gets its menu set to index 2, while a new one is navigated
                    // to in FrameReportDesign.
                    if (homeWindow.objHome1 != null)
                    {
                        homeWindow.frame.Navigate(homeWindow.objHome1);
                        if (homeWindow.objHome1.reportDesignPage != null)
                        {
                            homeWindow.objHome1.cmbSPMenu.SelectedIndex = 2;
                        }
                        else
                        {
                            homeWindow.objHome1.reportDesignPage = new NewReport(homeWindow.objHome1.mainScreen, homeWindow.objHome1.mainScreen.dbContext);
                            homeWindow.objHome1.FrameReportDesign.NavigationService.Navigate(homeWindow.objHome1.reportDesignPage);
                        }
                        // Each report type code selects a tab index, creates that tab's page only
                        // when it doesn't exist yet, shows it in auditScreen, trims the
                        // breadcrumbs, and loads the named report. Pages created earlier are
                        // reused, so their state carries over between notifications.
                        if (center.ReportType == "T106")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 0;
                            if (homeWindow.objHome1.reportDesignPage.formsFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.formsFrame = new AuditReports(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.formsFrame);
                            }
                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.formsFrame.LoadReportsCenter(center.ReportName, false, null);
                        }
                        else if (center.ReportType == "T107")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 1;
                            if (homeWindow.objHome1.reportDesignPage.securityScreenFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.securityScreenFrame = new SecurityReports(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.securityScreenFrame);
                            }

                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.securityScreenFrame.LoadReportsCenter(center.ReportName, false, null);
                        }
                        else if (center.ReportType == "T109")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 2;
                            if (homeWindow.objHome1.reportDesignPage.policyScreenFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.policyScreenFrame = new PolicyReports(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.policyScreenFrame);
                            }

                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.policyScreenFrame.LoadReportsCenter(center.ReportName, false,false, null);
                        }
                        else if (center.ReportType == "T108")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 3;
                            if (homeWindow.objHome1.reportDesignPage.usageScreenFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.usageScreenFrame = new UsageReports(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.usageScreenFrame);
                            }
                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.usageScreenFrame.LoadReportsCenter(center.ReportName, false, false, NavigationType.None, null);
                        }
                        else if (center.ReportType == "T110")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 4;
                            if (homeWindow.objHome1.reportDesignPage.configurationScreenFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.configurationScreenFrame = new ConfigurationReports(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.configurationScreenFrame);
                            }
                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.configurationScreenFrame.LoadReportsCenter(center.ReportName, false, null);
                        }
                        else if (center.ReportType == "T112")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 6;
                            if (homeWindow.objHome1.reportDesignPage.inventoryScreenFrame == null)
                            {
                                // The inventory grid is collapsed only when the inventory page is
                                // first created.
                                homeWindow.objHome1.reportDesignPage.grdInventory.Visibility = System.Windows.Visibility.Collapsed;
                                homeWindow.objHome1.reportDesignPage.inventoryScreenFrame = new InventoryPage(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.inventoryScreenFrame);
                            }

                            RemoveIncompleteBreadCrumb();                            
                            homeWindow.objHome1.reportDesignPage.inventoryScreenFrame.LoadReportsCenter(center.ReportName);
                        }
                        else if (center.ReportType == "T111")
                        {
                            homeWindow.objHome1.reportDesignPage.tabC.SelectedIndex = 5;
                            if (homeWindow.objHome1.reportDesignPage.migrationScreenFrame == null)
                            {
                                homeWindow.objHome1.reportDesignPage.migrationScreenFrame = new MigrationPlanning(homeWindow.objHome1.reportDesignPage, homeWindow.objHome1.reportDesignPage.versioningHelper, homeWindow.objHome1.reportDesignPage.context);
                                homeWindow.objHome1.reportDesignPage.auditScreen.Navigate(homeWindow.objHome1.reportDesignPage.migrationScreenFrame);
                            }
                            RemoveIncompleteBreadCrumb();
                            homeWindow.objHome1.reportDesignPage.migrationScreenFrame.LoadReportsCenter(center.ReportName, false, null);
                        }
                    }
                    else
                    {
                        // Without objHome1, the job row is looked up instead. Convert.ToInt32
                        // returns 0 for a null JobId and throws on non-numeric text, which also
                        // skips the deletion at the end.
                        DBConnectionString connectionClass = new DBConnectionString();
                        string connectionstring = connectionClass.GetConnectionString();
                        int jobId = Convert.ToInt32(tempJobId);
                        using (SharePointContext context = new SharePointContext(connectionstring))
                        {
                            var sqlJob = (context.Jobs.Where(m => m.uniqueId == jobId).OrderByDescending(m => m.uniqueId)).FirstOrDefault();

                            List<ContextInfo> credentials = homeWindow.objHome.MConnect.selectSiteCollection.CredentialsCollections;
                            // When saved credentials exist, a credential matching the job's site
                            // collection URL and user name is selected and given to a new
                            // notification-mode connect screen. Otherwise, a connect screen is
                            // filled from the notification's URL and user name and its settings
                            // are saved. With no saved credentials, nothing happens here.
                            if (credentials.Count > 0)
                            {
                                ContextInfo info = credentials.Where(m => (m.webUrl==sqlJob.SiteCollectionUrl) && (m.userName == sqlJob.UserName)).FirstOrDefault();
                                if (info != null)
                                {    
                                    homeWindow.objHome.MConnect.selectSiteCollection.cmbSiteCollectionUrl.SelectedItem = info;
                                    homeWindow.objHome.MConnect.connectScreen = new ConnectAgent(homeWindow.objHome.MConnect, ApplicationMode.NotificationMode, info);
                                }
                                else
                                {
                                    homeWindow.objHome.MConnect.connectScreen = new ConnectAgent(null, center.ReportUrl, center.ReportUserName);
                                    homeWindow.objHome.MConnect.connectScreen.appMode = ApplicationMode.NotificationMode;
                                    homeWindow.objHome.MConnect.connectScreen.cmbUserName.Text = center.ReportUserName;
                                    homeWindow.objHome.MConnect.connectScreen.rttbContentDatabase.Text = center.ReportUrl;
                                    homeWindow.objHome.MConnect.connectScreen.passwordBox1.Password = "STORED_PROFILE_PASSWORD";
                                    homeWindow.objHome.MConnect.connectScreen.SaveSettings();                            
                                }
                            }
                        }
                    }
                }
            }
            // Every non-email notification that gets this far is deleted once it is opened, which
            // also reloads the list; email notifications stay in the list.
            if (center.NotificationType != "Email")
            {
                RemoveNotificationFromDataBase(center);
            }            
        }

        /// <summary>
        /// Finds the row behind the pressed text through the item template's ContentPresenter. A
        /// null at any step, including a null row passed on, ends in an exception that is logged.
        /// </summary>
        private void TextBlock_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TextBlock block = sender as TextBlock;
                ContentPresenter presenter = block.TemplatedParent as ContentPresenter;
                Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notifyCenter = presenter.Content as Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter;
                ShowNotificationReport(notifyCenter);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }

        /// <summary>
        /// The row's close button deletes that row from the database without opening it, then the
        /// list reloads.
        /// </summary>
        private void NotificationCloseButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
             
                Button btn = sender as Button;
                ContentPresenter presenter = btn.TemplatedParent as ContentPresenter;
                Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter notifyCenter = presenter.Content as Pelvera.SPInsight.Core.Models.DataModels.NotificationCenter;
                if (notifyCenter != null)
                {
                    RemoveNotificationFromDataBase(notifyCenter);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(this.GetType().Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message);
            }
        }
    }
}
