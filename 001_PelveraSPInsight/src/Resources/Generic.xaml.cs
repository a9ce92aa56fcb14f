/*
 * Handles events raised by controls in shared WPF templates: the notification bell and
 * notification list, the breadcrumb trail, the user and connection menu, the theme picker, the
 * side panel toggle, the dashboard refresh button and sign-out. Nearly every handler casts
 * Application.Current.MainWindow to Home and changes that window's collections, frames and child
 * pages, so they share state through that window, the cached `home` field and the `Profile` list.
 * Notifications follow one path: notificationButton_Loaded seeds the count and pane collections,
 * Bd_Click or Publish_MouseDown opens what an entry points to, and RemoveNotification then removes
 * entries and lowers the counts. Related controls are reached through Tag and TemplatedParent
 * links set in the XAML templates, so most handlers depend on those casts succeeding. Most
 * handlers catch exceptions and write only the message to the error log, leaving any state changed
 * before the failure in place.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Security.Principal;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Core.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Entity;
using System.DirectoryServices;
using Pelvera.Windows.Application.Logging;
using System.IO;
using Pelvera.SPInsight.Core;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Windows.Input;
using Microsoft.Win32;
using Pelvera.SPInsight.Common;
using System.Xml.Linq;
using System.ServiceModel;
using Pelvera.SPInsight.Core.Communication;
using System.Diagnostics;
using MyDataClass = Pelvera.SPInsight.Metro.MetroMenuItem;

namespace Pelvera.SPInsight.Resources
{
    public partial class Generic
    {
        #region Fields

        /// <summary>
        /// Reference for NotifcationStatus class.
        /// </summary>
        NotificationStatus notify;
        /// <summary>
        /// Reference for Home class.
        /// </summary>
        Home home = Application.Current.MainWindow as Home;

        #endregion Fields

        #region Constructor

        /// <summary>
        /// Initialization of Generic components.
        /// </summary>
        public Generic()
        {
            // Default initialization 
            InitializeComponent();
        }

        #endregion Constructor

        #region Private Methods

        /// <summary>
        /// Load the notification bell count.
        /// </summary>
        /// <param name="sender">object.</param>
        /// <param name="e">RoutedEventArgs.</param>
        void notificationButton_Loaded(object sender, RoutedEventArgs e)
        {
            // Rebuilds the window's notification state each time the bell button loads. Each count
            // collection is replaced, not cleared, and gets one entry that starts collapsed with a
            // count of zero. The button is then bound to the new NotifyCenterCount instance. Any
            // binding made earlier to the old collections keeps pointing at the old objects.
            try
            {
                ToggleButton button = sender as ToggleButton;
                Home Home = Application.Current.MainWindow as Home;
                if (Home != null)
                {
                    Home.Notifier = new ObservableCollection<NotificationStatus>();
                    Home.NotifyCenterCount = new ObservableCollection<NotificationStatus>();
                    NotificationStatus newStatusCenter = new NotificationStatus();
                    newStatusCenter.Visible = Visibility.Collapsed;
                    newStatusCenter.TaskCount = 0;
                    NotificationStatus newStatus = new NotificationStatus();
                    newStatus.Visible = Visibility.Collapsed;
                    newStatus.TaskCount = 0;
                    // Entry 0 of NotifyCenterCount is the one that RemoveNotification and
                    // Canvas_MouseLeave later lower or reset. Both check Count > 0 before they
                    // index it, and this method is what guarantees that entry exists.
                    Home.NotifyCenterCount.Add(newStatusCenter);
                    Home.Notifier.Add(newStatus);
                    button.DataContext = Home.NotifyCenterCount;

                    // The file name is joined to the settings folder path with a literal
                    // backslash. Only the file's existence is used. It picks the Boolean passed to
                    // RunningTasksDetails.CreateInstance: true when the file is absent and false
                    // when it is present.
                    string filePath = Path.Combine(TaskManagerBase.SettingsFolderPath) + @"\CurrentRunningTaskDetails.xml";

                    RunningTasksDetails runningTaskDetailsObject = null;
                    if (File.Exists(filePath))
                    {
                        runningTaskDetailsObject = RunningTasksDetails.CreateInstance(false);
                    }
                    else
                    {
                        runningTaskDetailsObject = RunningTasksDetails.CreateInstance(true);
                    }

                    int count = runningTaskDetailsObject.TasksDetailsList.Count;

                    ListBox list = button.Tag as ListBox;

                    // NotificationCenter and NotifyPane are also replaced with new empty
                    // collections, so entries from an earlier load are dropped here.
                    Home.NotificationCenter = new ObservableCollection<NotificationCenter>();
                    Home.NotifyPane = new ObservableCollection<NotificationStatusPane>();

                    if (runningTaskDetailsObject.TasksDetailsList.Count > 0)
                    {

                        // Each running task becomes one pane entry with marquee mode on, progress
                        // 100 and the fixed status "Report is getting ready...". For example,
                        // three stored tasks give three entries in NotifyPane.
                        foreach (RunningTasksDetails.RunningTasksDetailsClass taskDetails in
                            runningTaskDetailsObject.TasksDetailsList)
                        {
                            NotificationStatusPane statusPaneNew = new NotificationStatusPane();
                            statusPaneNew.IsMarquee = true;
                            statusPaneNew.ProgressValue = 100;
                            statusPaneNew.ReportName = taskDetails.taskName;
                            // reportType is a plain integer cast directly to ReportType. Its
                            // stored numeric values must line up with the enum's members, or the
                            // pane gets an unnamed enum value.
                            statusPaneNew.ReportType = (ReportType)taskDetails.reportType;
                            statusPaneNew.ReportStatus = "Report is getting ready...";
                            statusPaneNew.Category = taskDetails.category;
                            // ReportName takes taskName while TaskName takes originalTaskName, so
                            // the pane keeps both the display name and the original name apart.
                            statusPaneNew.TaskName = taskDetails.originalTaskName;
                            Home.NotifyPane.Add(statusPaneNew);
                        }
                    }

                    // The Tag ListBox is bound to NotificationCenter, not to the NotifyPane
                    // collection filled above.
                    list.DataContext = Home.NotificationCenter;
                }
            }
            catch (Exception exc)
            {
                // Only exc.Message is logged. Whatever collections were already replaced before
                // the failure stay replaced.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "notificationButton_Loaded", exc.Message);
            }
        }

        /// <summary>
        /// Loads the Layout when layout gets updated.
        /// </summary>
        /// <param name="sender">objct.</param>
        /// <param name="e">EventArgs</param>
        void breadrumbBorder_LayoutUpdated(object sender, EventArgs e)
        {
            // LayoutUpdated fires after every layout pass, so this runs often. The Border's Tag
            // must hold the breadcrumb ListBox, or the cast throws and the message is logged. The
            // value passed to ScrollIntoView is count - 1, which is -1 for an empty list.
            try
            {
                if (sender != null)
                {
                    Border border = (sender as Border);
                    ListBox list = (ListBox)border.Tag;
                    int count = list.Items.Count;
                    list.ScrollIntoView(count - 1);
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "breadrumbBorder_LayoutUpdated", exc.Message);
            }
        }

        /// <summary>
        /// Removes the breadcrumb items beyond the fourth one.
        /// </summary>
        private void RemoveBreadCrumbItem()
        {
            Home Home = Application.Current.MainWindow as Home;
            // Trims the breadcrumb list so that at most indexes 0 to 3 stay. The loop walks
            // backwards so each removal does not shift the indexes still to be visited. For
            // example, with seven entries it removes indexes 6, 5 and 4 and leaves four. Bd_Click
            // calls this before each ExecuteReport.
            if (Home.breadCrumbList.Count > 4)
            {
                for (int i = Home.breadCrumbList.Count - 1; i >= 4; i--)
                {
                    BreadcrumbModel breadcrumb = Home.breadCrumbList[i];
                    // A null entry is skipped and left in the list, so the list can end up longer
                    // than four when trailing entries are null.
                    if (breadcrumb != null)
                    {
                        Home.breadCrumbList.Remove(breadcrumb);
                    }
                }
            }
        }

        /// <summary>
        /// Handles the click event of notification report view button.
        /// </summary>
        void Bd_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The clicked button's Tag holds the popup, which is closed first. Its
                // TemplatedParent ListBoxItem holds the clicked NotificationCenter entry as
                // Content. The handler then takes one of three routes: open a finished export
                // file, show a live compare result, or open the matching report page (reconnecting
                // first if no context page exists). It always ends with RemoveNotification.
                Button clickedButton = sender as Button;
                Popup popup = (Popup)clickedButton.Tag;
                popup.IsOpen = false;
                ListBoxItem item = (ListBoxItem)clickedButton.TemplatedParent;
                ListBox listBox = (ListBox)item.Parent;
                NotificationCenter statusPane = (NotificationCenter)item.Content;
                Home Home = Application.Current.MainWindow as Home;
                // Joins the live compare job ids into one comma-separated string. For example,
                // [12, 15] builds "12,15," and TrimEnd turns it into "12,15". A null or empty list
                // gives "".
                string LiveCompareJobIds = "";
                if (statusPane.LiveCompareJobId != null && statusPane.LiveCompareJobId.Count > 0)
                {
                    foreach (int jobId in statusPane.LiveCompareJobId)
                    {
                        LiveCompareJobIds += jobId + ",";
                    }
                }
                LiveCompareJobIds = LiveCompareJobIds.TrimEnd(',');
                // The status must match "Export Completed" exactly. Export entries with any other
                // status fall through to the ReportType checks below.
                if (statusPane.NotificationType == NotificationType.Export && statusPane.ReportStatus == "Export Completed")
                {
                    try
                    {
                        // The export file is opened through its shell association. A missing file
                        // does nothing. A failure is logged with the extra "Export" tag, and the
                        // outer flow still goes on to RemoveNotification.
                        if (File.Exists(statusPane.exportPath))
                        {
                            ProcessStartInfo start = new ProcessStartInfo(statusPane.exportPath);
                            Process.Start(start);
                        }
                    }
                    catch (Exception exc)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "Export", "Bd_Click", exc.Message);
                    }
                }
                else if (statusPane.ReportType == ReportType.LiveCompare)
                {
                    // When homeMain is null this branch does nothing, but the notification is
                    // still removed at the end.
                    if (Home.homeMain != null)
                    {
                        // Selected index 2 of agentListBox is treated as the compare page already
                        // showing. Otherwise the LiveCompare page is created on first use from
                        // T301 settings in the tasks folder, shown in compareFrame, and the
                        // breadcrumb is updated with its title.
                        if (Home.homeMain.agentListBox.SelectedIndex != 2)
                        {
                            if (Home.homeMain.liveCompare == null)
                            {
                                Home.homeMain.liveCompareSettings = LiveCompareSettings.CreateInstance("", TaskType.T301.ToString(), Pelvera.SPInsight.Core.TaskManagerBase.TasksFolderPath);
                                Home.homeMain.liveCompare = new LiveCompare(Home.homeMain.liveCompareSettings, false);
                            }
                            Home.homeMain.compareFrame.Navigate(Home.homeMain.liveCompare);
                            Home.AddBreadcrumb(Home.homeMain.liveCompare.Title, Home.homeMain.liveCompare.Name, null);
                            Home.RemoveBreadcrumb(Home.homeMain.liveCompare.Title);
                        }

                        if (Home.homeMain.liveCompare != null)
                        {
                            // Switches the compare page to tab 1 and replaces viewResult with a
                            // new CompareViewResult built from the report name, task type "T301"
                            // and the joined job ids.
                            Home.homeMain.liveCompare.LCtab.SelectedIndex = 1;
                            Home.homeMain.liveCompare.viewResult = new CompareViewResult(Home.homeMain.liveCompare, statusPane.ReportName, "T301", LiveCompareJobIds);
                            // The result is only pushed and navigated to when the compare page
                            // already exists. Otherwise only viewResult is replaced.
                            if (Home.homeMain.liveCompare.liveCompareManager != null)
                            {
                                // The manager takes the same values as the view result, but in the
                                // order name, ids, type.
                                Home.homeMain.liveCompare.liveCompareManager.CompareViewResult(statusPane.ReportName, LiveCompareJobIds, "T301");
                                Home.homeMain.liveCompare.PageFrame.Navigate(Home.homeMain.liveCompare.viewResult);
                            }
                        }
                    }
                }
                else
                {
                    // With a context page, the main frame goes to it and its NewReport page is
                    // made available. An existing NewReport only gets navigation index 2. A
                    // missing one is built from the context page's connect agent and shown in its
                    // frame.
                    if (Home.contextPage != null)
                    {
                        Home.mainFrame.Navigate(Home.contextPage);
                        if (Home.contextPage.newReport != null)
                        {
                            Home.contextPage.navigation.SelectedIndex = 2;
                        }
                        else
                        {
                            Home.contextPage.newReport = new NewReport(Home.contextPage.connectAgent, Home.contextPage.connectAgent.connectAgent);
                            Home.contextPage.frame.NavigationService.Navigate(Home.contextPage.newReport);
                        }

                        // Each ReportType maps to a newNavigation index and to a page field on
                        // NewReport: Audit 0, Security 1, Policy 2, Usage 3, Configuration 4,
                        // Miration 5, Inventory 6. A page is created and navigated to only the
                        // first time. Later clicks reuse the existing instance. Every branch trims
                        // the breadcrumbs and then runs ExecuteReport with the report name.
                        if (statusPane.ReportType == ReportType.Audit)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 0;
                            if (Home.contextPage.newReport.auditReportPage == null)
                            {
                                Home.contextPage.newReport.auditReportPage = new AuditReports(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.auditReportPage);
                            }
                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.auditReportPage.ExecuteReport(statusPane.ReportName, false, null);
                        }
                        else if (statusPane.ReportType == ReportType.Security)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 1;
                            if (Home.contextPage.newReport.securityReportPage == null)
                            {
                                Home.contextPage.newReport.securityReportPage = new SecurityReports(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.securityReportPage);
                            }
                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.securityReportPage.ExecuteReport(statusPane.ReportName, false, null);
                        }
                        else if (statusPane.ReportType == ReportType.Policy)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 2;
                            if (Home.contextPage.newReport.policyReportPage == null)
                            {
                                Home.contextPage.newReport.policyReportPage = new PolicyReports(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.policyReportPage);
                            }
                            RemoveBreadCrumbItem();
                            // Policy's ExecuteReport takes one more Boolean than Audit, Security
                            // and Configuration. Usage below also takes NavigationType.None.
                            Home.contextPage.newReport.policyReportPage.ExecuteReport(statusPane.ReportName, false, false, null);
                        }
                        else if (statusPane.ReportType == ReportType.Usage)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 3;
                            if (Home.contextPage.newReport.usageAnalysisReportPage == null)
                            {
                                Home.contextPage.newReport.usageAnalysisReportPage = new UsageReports(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.usageAnalysisReportPage);
                            }
                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.usageAnalysisReportPage.ExecuteReport(statusPane.ReportName, false, false, NavigationType.None, null);
                        }
                        else if (statusPane.ReportType == ReportType.Configuration)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 4;
                            if (Home.contextPage.newReport.auditReportPage2 == null)
                            {

                                // Configuration reports are kept in the auditReportPage2 field,
                                // which browseBack_Click also checks.
                                Home.contextPage.newReport.auditReportPage2 = new ConfigurationReports(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.auditReportPage2);
                            }

                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.auditReportPage2.ExecuteReport(statusPane.ReportName, false, null);
                        }
                        else if (statusPane.ReportType == ReportType.Inventory)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 6;
                            if (Home.contextPage.newReport.inventory == null)
                            {
                                // The report header is hidden only when the inventory page is
                                // first created. It is not hidden again on later clicks.
                                Home.contextPage.newReport.reportHeader.Visibility = Visibility.Collapsed;
                                Home.contextPage.newReport.inventory = new InventoryPage(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.inventory);
                            }
                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.inventory.ExecuteReport(statusPane.ReportName);
                        }
                        else if (statusPane.ReportType == ReportType.Miration)
                        {
                            Home.contextPage.newReport.newNavigation.SelectedIndex = 5;
                            if (Home.contextPage.newReport.migration == null)
                            {
                                Home.contextPage.newReport.migration = new Pages.MigrationPlanning(Home.contextPage.newReport, Home.contextPage.newReport.reportPanel, Home.contextPage.newReport.reportContext);
                                Home.contextPage.newReport.newReportFrame.NavigationService.Navigate(Home.contextPage.newReport.migration);
                            }
                            RemoveBreadCrumbItem();
                            Home.contextPage.newReport.migration.ExecuteReport(statusPane.ReportName, false, null);
                        }
                    }
                    else
                    {
                        // With no context page, the handler reconnects from job history. It takes
                        // the job with the highest uniqueId whose site collection URL and user
                        // name match the notification. That job's URL and the user name are then
                        // looked up among the connected agents.
                        string connectionStringBuilder = new DBConnectionString().GetConnectionString();
                        using (SharePointContext ctx = new SharePointContext(connectionStringBuilder))
                        {
                            Job jobDetails = ctx.Jobs.Where(m => m.SiteCollectionUrl == statusPane.ReportUrl && m.UserName == statusPane.ReportUserName).OrderByDescending(m => m.uniqueId).FirstOrDefault();
                            List<ContextInfo> connectedAgents = Home.homeMain.connectPage.connectedAgents.contexts;
                            ContextInfo ctxInfo = connectedAgents.Where(m => m.webUrl == jobDetails.SiteCollectionUrl && m.userName == statusPane.ReportUserName).FirstOrDefault();
                            // A known agent is selected in the favourites list and wrapped in a
                            // new ConnectAgent in NotificationMode. Otherwise a ConnectAgent is
                            // built from the URL and user name, its fields are filled, and
                            // CheckConnection is called.
                            if (ctxInfo != null)
                            {
                                Home.homeMain.connectPage.connectedAgents.favouriteSiteCollectionList.SelectedItem = ctxInfo;
                                Home.homeMain.connectPage.connectAgent = new ConnectAgent(Home.homeMain.connectPage, ApplicationMode.NotificationMode, ctxInfo);
                            }
                            else
                            {
                                Home.homeMain.connectPage.connectAgent = new ConnectAgent((SelectSiteCollection)null, statusPane.ReportUrl, statusPane.ReportUserName);
                                Home.homeMain.connectPage.connectAgent.connectMode = ApplicationMode.NotificationMode;
                                Home.homeMain.connectPage.connectAgent.UserId.Text = statusPane.ReportUserName;
                                Home.homeMain.connectPage.connectAgent.Url.Text = statusPane.ReportUrl;
                                // This is the same constant that context_Click stores in the
                                // password box Tag when a stored credential applies.
                                Home.homeMain.connectPage.connectAgent.UserPassword.Password = "STORED_PROFILE_PASSWORD";
                                Home.homeMain.connectPage.connectAgent.CheckConnection();
                            }
                        }
                    }
                }
                // Reached by every route that did not throw. Passing true also removes the
                // matching "Report Started" entry and lowers the counts for it.
                RemoveNotification(statusPane, true);
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "Bd_Click", exc.Message);
            }
        }

        /// <summary>
        /// Closes Notification panel.
        /// </summary>
        /// <param name="sender">Event trigger.</param>
        /// <param name="e">RoutedEventArgs.</param>
        void NotificationCloseButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Closing an entry passes false, so only the clicked entry goes and any matching
                // "Report Started" entry stays in the list.
                Button currentButton = sender as Button;
                ListBoxItem listItem = (ListBoxItem)currentButton.TemplatedParent;
                NotificationCenter statusCenter = listItem.Content as NotificationCenter;
                if (statusCenter != null)
                {
                    RemoveNotification(statusCenter, false);
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "NotificationCloseButton_Click", exc.Message);
            }
        }
        /// <summary>
        /// Removes a business notification instance.
        /// </summary>
        /// <param name="center">A NotificationCenter instance representing a business notification.</param>
        /// <param name="IsNotificationNeedToRemove">Whether the matching started notification is removed as well.</param>
        public void RemoveNotification(NotificationCenter center, bool IsNotificationNeedToRemove)
        {
            // Removes one entry and lowers the bell count. When NotificationCenter has entries and
            // center is not null, it finds the last entry with the same ReportName and ReportType
            // whose status is "Report Started", then removes center. With the flag set and a match
            // found, that match is removed too, and Menu[2] and NotifyCenterCount[0] each drop by
            // one. The block at the end then lowers both counts once more. Menu must hold at least
            // three items when it is set.
            Home Home = Application.Current.MainWindow as Home;
            NotificationCenter center1;
            if (Home.NotificationCenter.Count > 0)
            {
                if (center != null)
                {
                    // The match is looked up before center is removed from the collection.
                    center1 = Home.NotificationCenter.Where(m => m.ReportName == center.ReportName && m.ReportType ==
                       center.ReportType && m.ReportStatus == "Report Started").LastOrDefault();
                    Home.NotificationCenter.Remove(center);
                    if (IsNotificationNeedToRemove)
                    {
                        if (center1 != null)
                        {
                            Home.NotificationCenter.Remove(center1);

                            if (Home.Menu != null && Home.Menu.Menu != null)
                                Home.Menu.Menu[2].TaskCount -= 1;

                            if (Home.NotifyCenterCount.Count > 0)
                                Home.NotifyCenterCount[0].TaskCount -= 1;
                        }
                    }
                }
            }
            // Runs even when NotificationCenter is empty or center is null. Example: a count of 3
            // with the flag set and a match found goes 3 to 2 to 1 and stays visible. A count of 1
            // without a match drops to 0 and is collapsed, and a count of 0 drops to -1, which
            // also collapses because only values above zero show.
            if (Home.NotifyCenterCount.Count > 0)
            {
                if (Home.Menu != null && Home.Menu.Menu != null)
                    Home.Menu.Menu[2].TaskCount -= 1;

                Home.NotifyCenterCount[0].TaskCount -= 1;
                if (Home.NotifyCenterCount[0].TaskCount > 0)
                    Home.NotifyCenterCount[0].Visible = Visibility.Visible;
                else
                    Home.NotifyCenterCount[0].Visible = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Sends a cancel request for a job to the agent serving the given URL. The message looks
        /// like &lt;AgentMessage&gt;&lt;Job
        /// Name="Get-Cancel"/&gt;&lt;CancelJobId&gt;id&lt;/CancelJobId&gt;&lt;ReportCancel&gt;True&lt;/ReportCancel&gt;&lt;/AgentMessage&gt;,
        /// saved into a memory stream. The agent's server and port come from the database, and the
        /// stream goes through an IBroadcastService proxy.
        /// </summary>
        public void SendMessage(int jobId, string Url)
        {
            DBConnectionString dbConnString = new DBConnectionString();
            string connectionString = dbConnString.GetConnectionString();
            // The Job element is created with an empty Name attribute, which is set to
            // "Get-Cancel" two lines below.
            XElement message = new XElement("AgentMessage", new XElement("Job", new XAttribute("Name", "")), new XElement("CancelJobId", jobId), new XElement("ReportCancel", "True"));
            var job = message.Elements("Job").First();
            job.Attribute("Name").Value = "Get-Cancel";
            XDocument xDocument = new XDocument();
            xDocument.Add(message);
            Stream stream = new MemoryStream();
            xDocument.Save(stream);
            var streamReader = new StreamReader(stream);
            var xml = streamReader.ReadToEnd();
            // The position is reset to 0 after saving so the service reads the document from its
            // start.
            stream.Position = 0;
            Core.Communication.Binding binding = new Core.Communication.Binding();
            string serverName = "";
            string serverPort = "";
            using (SharePointContext ctx = new SharePointContext(connectionString))
            {
                // Matches provisioned site collections whose URL equals the given one, ignoring
                // case, or whose stored URL is a prefix of the uppercased given URL. AsNoTracking
                // keeps these read-only rows out of the context's change tracking.
                var siteCollections = ctx.ProvisionSiteCollections.AsNoTracking()
                                          .Where(m => m.Url.ToUpper() == Url.ToUpper() ||
                                                 Url.ToUpper().StartsWith(m.Url)).AsEnumerable();
                // The first matching site collection supplies its farm's first provision agent,
                // which gives the server name and port. With no match both stay "", and no message
                // is sent.
                if (siteCollections.Count() > 0)
                {
                    var provisionAgent = siteCollections.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                    serverName = provisionAgent.ServerName;
                    serverPort = provisionAgent.Port;
                }
            }
            if (serverName != "" && serverPort != "")
            {
                // A new proxy is created on every call from the resolved server and port.
                IBroadcastService client = binding.CreateProxy(serverName, serverPort);
                client.ProcessMessage(stream);
            }
        }

        /// <summary>
        /// Handles the click event of 'View Context' branding control.
        /// </summary>
        /// <param name="sender">Event instance.</param>
        /// <param name="e">RoutedEventArgs.</param>
        void context_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The button's TemplatedParent ListBoxItem carries the menu popup in its Tag and a
                // menu item in its Content. The popup's own Tag holds the list. The item is
                // deselected after each click. Menu names are compared case-insensitively through
                // ToUpper against "Sign Out", "Reconnect" and "Switch User". LoadConnect adds only
                // "Switch User".
                Button button = sender as Button;
                ListBoxItem item = (ListBoxItem)button.TemplatedParent;
                Popup popup = (Popup)item.Tag;
                MyDataClass menuItem = (MyDataClass)item.Content;
                item.IsSelected = false;
                ListBox list = (ListBox)popup.Tag;
                string item1 = menuItem.Name;
                Home Home = Application.Current.MainWindow as Home;
                if (item1.ToUpper() == "Sign Out".ToUpper())
                {
                    // Sign Out runs the same steps as SignOutButton_Click, and also closes the
                    // menu popup first.
                    popup.IsOpen = false;
                    Home.SignoutButton.Visibility = Visibility.Visible;
                    Home.IsDashboardSiteCollectionRefreshNeeded = true;
                    Home.IsDashboardSiteSummaryRefreshNeeded = true;
                    Home.IsDashboardPageHitsRefreshNeeded = true;
                    Home.IsDashboardUserVisitsRefreshNeeded = true;

                    if (Home.homeMain != null && Home.homeMain.notificationCenterPage != null)
                    {
                        Home.homeMain.notificationCenterPage.ClearAllNotifications();
                    }
                }
                else if (item1.ToUpper() == "Reconnect".ToUpper() ||
                    item1.ToUpper() == "Switch User".ToUpper())
                {
                    try
                    {
                        string url = "";
                        string name = "";
                        // The clicked element is kept so the connect popup can be placed under it.
                        UIElement source = e.OriginalSource as UIElement;


                        // There are two routes. When the connect page exists, a new ConnectAgent
                        // is built and shown in its userAccount popup. Otherwise an existing
                        // active ConnectAgent with a selected popup is reused in its own
                        // agentPopup. If neither applies, nothing opens.
                        if (Home.homeMain.connectPage != null)
                        {
                            if (Home.homeMain.connectPage.siteCollectionSelector != null)
                            {
                                // With a site collection selector, the URL comes from its selected
                                // site collection. With a context page, the user name comes from
                                // upassword.Tag, and only when upassword has text. Without a
                                // context page, it comes from the site collection's UserName. If
                                // neither a selector nor an agent exists, url and name stay "".
                                SiteCollectionModel item2 = Home.homeMain.connectPage.siteCollectionSelector.siteCollectionList.SelectedItem as SiteCollectionModel;
                                url = item2.URL;
                                if (Home.contextPage != null)
                                {
                                    if (Home.contextPage.upassword.Text != "")
                                        name = Home.contextPage.upassword.Tag.ToString();
                                }
                                else
                                    name = item2.UserName;
                            }
                            else if (Home.homeMain.connectPage.connectAgent != null)
                            {
                                // Without a selector, the URL comes from the current connect
                                // agent. With a context page the name prefers upassword.Tag over
                                // its Text. Without a context page it is the agent's uname.
                                url = Home.homeMain.connectPage.connectAgent._url;

                                if (Home.contextPage != null)
                                {
                                    if (Home.contextPage.upassword.Text != "")
                                    {
                                        if (Home.contextPage.upassword.Tag != null)
                                            name = Home.contextPage.upassword.Tag.ToString();
                                        else
                                            name = Home.contextPage.upassword.Text.ToString();
                                    }
                                }
                                else
                                    name = Home.homeMain.connectPage.connectAgent.uname;

                            }
                            // The new ConnectAgent replaces the connect page's existing one and is
                            // given the menu popup as connectPopup.
                            Home.homeMain.connectPage.connectAgent = new ConnectAgent(Home.homeMain.connectPage.siteCollectionSelector, url, name);
                            Home.homeMain.connectPage.connectAgent.connectPopup = popup;
                            //If home page is in same page, Copy back the source page data
                            if (Home.contextPage != null)
                            {
                                // With a context page, the authentication mode, web application id
                                // and agent come from its source connection. The agent is matched
                                // on name and port, and becomes null when none matches.
                                Home.homeMain.connectPage.connectAgent.authenticationMode.Text = Home.contextPage.sourceConnection.SourceSite.AuthenticationMode.ToString();
                                Home.homeMain.connectPage.connectAgent.WebApplicationId = Home.contextPage.sourceConnection.SourceSite.WebApplicationUniqueId;
                                if (Home.HomeViewModel.AgentCollection.Count > 0)
                                {
                                    AgentViewModel selectedAgent = Home.HomeViewModel.AgentCollection.Where(m => m.AgentName == Home.contextPage.sourceConnection.SourceAgent.AgentName && m.Port == Home.contextPage.sourceConnection.SourceAgent.AgentPortNumber).FirstOrDefault();
                                    Home.homeMain.connectPage.connectAgent.selectedAgent = selectedAgent;
                                }
                                // If a network credential is stored for the user id, or the id
                                // equals the source site's domain user name (case-insensitive),
                                // the password box shows "Stored Credential" and its Tag gets the
                                // constant. Otherwise the password box takes focus. This check
                                // reads UserId.Text before it is overwritten with name further
                                // down.
                                if (ProfileManagerBase.GetNetworkCredential(Home.homeMain.connectPage.connectAgent.UserId.Text) != null || String.Equals(Home.contextPage.sourceConnection.SourceSite.DomainUserName, Home.homeMain.connectPage.connectAgent.UserId.Text, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Password = "Stored Credential";
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Tag = "STORED_PROFILE_PASSWORD";
                                }
                                else
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Focus();
                            }
                            else
                            {
                                // Without a context page, the values come from the agent's own
                                // source site, the selector's site collection and the connect
                                // page's connected agent. The name test compares against name
                                // instead of the domain user.
                                Home.homeMain.connectPage.connectAgent.authenticationMode.Text = Home.homeMain.connectPage.connectAgent.connectAgent.SourceSite.AuthenticationMode.ToString();
                                Home.homeMain.connectPage.connectAgent.WebApplicationId = Home.homeMain.connectPage.siteCollectionSelector.siteCollection.WebApplicationUniqueId;
                                if (Home.HomeViewModel.AgentCollection.Count > 0)
                                {
                                    AgentViewModel selectedAgent = Home.HomeViewModel.AgentCollection.Where(m => m.AgentName == Home.homeMain.connectPage.agent.connectedAgent.AgentName && m.Port == Home.homeMain.connectPage.agent.connectedAgent.Port).FirstOrDefault();
                                    Home.homeMain.connectPage.connectAgent.selectedAgent = selectedAgent;
                                }
                                if (ProfileManagerBase.GetNetworkCredential(Home.homeMain.connectPage.connectAgent.UserId.Text) != null || String.Equals(name, Home.homeMain.connectPage.connectAgent.UserId.Text, StringComparison.InvariantCultureIgnoreCase))
                                {
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Password = "Stored Credential";
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Tag = "STORED_PROFILE_PASSWORD";
                                }
                                else
                                    Home.homeMain.connectPage.connectAgent.UserPassword.Focus();
                            }

                            // The user id and URL fields are set only after the credential check
                            // above.
                            Home.homeMain.connectPage.connectAgent.UserId.Text = name;
                            Home.homeMain.connectPage.connectAgent.Url.Text = url;
                            // The popup opens below the clicked element. Because StaysOpen is
                            // false, clicking elsewhere closes it. IsOpen is toggled, so a second
                            // click on an open popup closes it.
                            Home.homeMain.connectPage.userAccount.PlacementTarget = source;
                            Home.homeMain.connectPage.userAccount.Child = Home.homeMain.connectPage.connectAgent;
                            Home.homeMain.connectPage.userAccount.Focusable = true;
                            Home.homeMain.connectPage.userAccount.StaysOpen = false;
                            Home.homeMain.connectPage.userAccount.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                            Home.homeMain.connectPage.userAccount.IsOpen = !Home.homeMain.connectPage.userAccount.IsOpen;
                            // A new routed command bound to Escape runs
                            // SwitchCharacterSetCanceled, and the KeyDown handler runs
                            // Popup_KeyDown. Both close this popup. Each click adds another
                            // binding and another handler to the same popup.
                            var cc = new RoutedCommand();
                            cc.InputGestures.Add(new KeyGesture(Key.Escape));
                            Home.homeMain.connectPage.userAccount.CommandBindings.Add(new CommandBinding(cc, SwitchCharacterSetCanceled));
                            Home.homeMain.connectPage.userAccount.KeyDown += new System.Windows.Input.KeyEventHandler(Popup_KeyDown);
                        }
                        else if (Home.activeConnectAgent != null && Home.activeConnectAgent.selectedPopup != null)
                        {
                            // In this route name is still "", so the String.Equals test only
                            // matches an empty user id. The authentication mode is copied from the
                            // selected popup through a cast to SPAuthenticationMode.
                            Home.activeConnectAgent.connectPopup = popup;
                            Home.activeConnectAgent.connectAgent.SourceSite.AuthenticationMode = (Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode)Home.activeConnectAgent.selectedPopup.AuthenticationMode;
                            Home.activeConnectAgent.authenticationMode.Text = Home.activeConnectAgent.connectAgent.SourceSite.AuthenticationMode.ToString();
                            if (ProfileManagerBase.GetNetworkCredential(Home.activeConnectAgent.UserId.Text) != null || String.Equals(name, Home.activeConnectAgent.UserId.Text, StringComparison.InvariantCultureIgnoreCase))
                            {
                                Home.activeConnectAgent.UserPassword.Password = "Stored Credential";
                                Home.activeConnectAgent.UserPassword.Tag = "STORED_PROFILE_PASSWORD";
                            }
                            else
                                Home.activeConnectAgent.UserPassword.Focus();
                            // The user id and URL are restored from the agent's own uname and _url
                            // after the credential check.
                            Home.activeConnectAgent.UserId.Text = Home.activeConnectAgent.uname;
                            Home.activeConnectAgent.Url.Text = Home.activeConnectAgent._url;
                            Home.activeConnectAgent.agentPopup.PlacementTarget = source;
                            Home.activeConnectAgent.agentPopup.Child = Home.activeConnectAgent;
                            Home.activeConnectAgent.agentPopup.Focusable = true;
                            Home.activeConnectAgent.agentPopup.StaysOpen = false;
                            Home.activeConnectAgent.agentPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                            Home.activeConnectAgent.agentPopup.IsOpen = !Home.activeConnectAgent.agentPopup.IsOpen;
                            var cc = new RoutedCommand();
                            cc.InputGestures.Add(new KeyGesture(Key.Escape));
                            Home.activeConnectAgent.agentPopup.CommandBindings.Add(new CommandBinding(cc, SwitchCharacterSetCanceled));
                            Home.activeConnectAgent.agentPopup.KeyDown += new System.Windows.Input.KeyEventHandler(Popup_KeyDown);
                        }
                    }
                    catch (Exception exc)
                    {
                        // The inner catch logs under "context_Click()" and the outer one under
                        // "context_Click", so the log shows which part failed.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "context_Click()", exc.Message);
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "context_Click", exc.Message);
            }
        }

        /// <summary>
        /// Closes the connect agent popup when Escape is pressed.
        /// </summary>
        /// <param name="sender">Object.</param>
        /// <param name="e">KeyEvent arguments.</param>
        private void Popup_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Chooses which popup to close with the same test as context_Click: the connect page's
            // userAccount when it exists, otherwise the active agent's agentPopup. It reads the
            // cached `home` field, not MainWindow.
            if (e.Key == Key.Escape)
            {
                if (home.homeMain.connectPage != null)
                {
                    home.homeMain.connectPage.userAccount.IsOpen = false;
                }
                else
                {
                    home.activeConnectAgent.agentPopup.IsOpen = false;
                }
            }
        }

        /// <summary>
        /// Closes the connect agent popup.
        /// </summary>
        /// <param name="sender">Object.</param>
        /// <param name="e">RoutedEvent arguments.</param>
        private void SwitchCharacterSetCanceled(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
        {
            // Runs for the Escape command binding added in context_Click and closes the same popup
            // Popup_KeyDown would close.
            if (home.homeMain.connectPage != null)
            {
                home.homeMain.connectPage.userAccount.IsOpen = false;
            }
            else
            {
                home.activeConnectAgent.agentPopup.IsOpen = false;
            }
        }

        /// <summary>
        /// Handles click event of user settings button.
        /// </summary>
        /// <param name="sender">Event instance.</param>
        /// <param name="e">RoutedEventArgs instance.</param>
        void UserSettings_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The toggle button's Tag must be the settings popup. This handler only ever opens
                // it.
                ToggleButton button = sender as ToggleButton;
                Popup popup = (Popup)button.Tag;
                popup.IsOpen = true;
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "back_Click", exc.Message);
            }
        }

        /// <summary>
        /// Handles the Click event of 'BrowseBack' branding control in the page.
        /// </summary>
        /// <param name="sender">Event instance.</param>
        /// <param name="e">RoutedEventArgs.</param>
        void browseBack_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // This handler never navigates. It only removes entries from the context frame's
                // back stack, depending on which report page exists. It returns at once while the
                // frame shows a HistoryPage or ViewResult. Pages are checked in the order usage,
                // audit, security, policy, configuration, migration, and only the first non-null
                // one is considered.
                Home home = Application.Current.MainWindow as Home;
                if (home.contextPage != null)
                {
                    if (home.contextPage.frame.Content is HistoryPage || home.contextPage.frame.Content is ViewResult)
                    {
                        return;
                    }
                    else if (home.contextPage.newReport != null)
                    {
                        if (home.contextPage.newReport.usageAnalysisReportPage != null)
                        {
                            if (home.contextPage.newReport.usageAnalysisReportPage.reportAndScheduleTask != null)
                            {
                                // For a usage page bound to the dashboard, the first site summary
                                // load removes two entries, or one when the inner frame shows
                                // ReportOptions. Later loads remove one. A schedule-task binding
                                // also removes one.
                                if (home.contextPage.newReport.usageAnalysisReportPage.reportAndScheduleTask.Bindtype == NavigationType.DashBoard)
                                {
                                    if (home.IsFirstTimeSiteSummaryLoad)
                                    {
                                        if (home.contextPage.newReport.usageAnalysisReportPage.reportAndScheduleTask.innerFrame.Content is ReportOptions)
                                        {
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                        }
                                        else
                                        {
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                        }
                                    }
                                    else
                                    {
                                        home.contextPage.frame.NavigationService.RemoveBackEntry();
                                    }
                                }
                                else if (home.contextPage.newReport.usageAnalysisReportPage.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                                {
                                    home.contextPage.frame.NavigationService.RemoveBackEntry();
                                }
                            }
                        }
                        else if (home.contextPage.newReport.auditReportPage != null)
                        {
                            if (home.contextPage.newReport.auditReportPage.reportAndScheduleTask != null)
                            {
                                if (home.contextPage.newReport.auditReportPage.reportAndScheduleTask != null)
                                {
                                    if (home.contextPage.newReport.auditReportPage.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                                    {
                                        home.contextPage.frame.NavigationService.RemoveBackEntry();
                                    }
                                }
                            }
                        }
                        else if (home.contextPage.newReport.securityReportPage != null)
                        {
                            if (home.contextPage.newReport.securityReportPage.reportAndScheduleTask != null)
                            {
                                if (home.contextPage.newReport.securityReportPage.reportAndScheduleTask != null && home.contextPage.newReport.securityReportPage.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                                {
                                    home.contextPage.frame.NavigationService.RemoveBackEntry();
                                }
                            }
                        }
                        else if (home.contextPage.newReport.policyReportPage != null)
                        {
                            if (home.contextPage.newReport.policyReportPage.reportAndScheduleTask != null)
                            {
                                // Policy follows the same rule as usage, but keyed on
                                // IsFirstTimeSiteCollectionLoad. The ScheduleTask test below is a
                                // separate if, and Bindtype cannot equal both values, so at most
                                // one of the two applies.
                                if (home.contextPage.newReport.policyReportPage.reportAndScheduleTask.Bindtype == NavigationType.DashBoard)
                                {
                                    if (home.IsFirstTimeSiteCollectionLoad)
                                    {
                                        if (home.contextPage.newReport.policyReportPage.reportAndScheduleTask.innerFrame.Content is ReportOptions)
                                        {
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                        }
                                        else
                                        {
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                            home.contextPage.frame.NavigationService.RemoveBackEntry();
                                        }
                                    }
                                    else
                                    {
                                        home.contextPage.frame.NavigationService.RemoveBackEntry();
                                    }
                                }
                                if (home.contextPage.newReport.policyReportPage.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                                {
                                    home.contextPage.frame.NavigationService.RemoveBackEntry();
                                }
                            }
                        }
                        else if (home.contextPage.newReport.auditReportPage2 != null)
                        {
                            if (home.contextPage.newReport.auditReportPage2 != null)
                            {
                                if (home.contextPage.newReport.auditReportPage2.reportAndScheduleTask != null)
                                {
                                    if (home.contextPage.newReport.auditReportPage2.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                                    {
                                        home.contextPage.frame.NavigationService.RemoveBackEntry();
                                    }
                                }
                            }
                        }
                        else if (home.contextPage.newReport.migration != null)
                        {
                            if (home.contextPage.newReport.migration.reportAndScheduleTask != null && home.contextPage.newReport.migration.reportAndScheduleTask.Bindtype == NavigationType.ScheduleTask)
                            {
                                home.contextPage.frame.NavigationService.RemoveBackEntry();
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "browseBack_Click", exc.Message);
            }
        }

        /// <summary>
        /// Runs on PreviewMouseDown, so before the item's own mouse handling, and only when the
        /// window and homeMain exist. It switches on the menu item's Title. Titles not listed are
        /// ignored.
        /// </summary>
        void HomeListItem_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (home != null && home.homeMain != null)
                {
                    ListBoxItem item = sender as ListBoxItem;
                    MetroMenuItem homeItem = item.Content as MetroMenuItem;
                    switch (homeItem.Title)
                    {
                        case "App Profile":
                            try
                            {
                                // App Profile hides the back button and sets the first
                                // breadcrumb's Tag to "Visible".
                                home.browseBackBtn.Visibility = Visibility.Collapsed;
                                if (home.breadCrumbList.Count > 0)
                                {
                                    BreadcrumbModel breadcrumb = home.breadCrumbList[0];
                                    breadcrumb.Tag = "Visible";
                                }
                                if (home.breadCrumbList.Count >= 1)
                                {
                                    // The i-- undoes the i++, so index 1 is removed again and
                                    // again until one entry is left. For example, four entries
                                    // lead to three removals.
                                    for (int i = 1; i < home.breadCrumbList.Count; i++)
                                    {
                                        home.breadCrumbList.RemoveAt(i);
                                        i--;
                                    }
                                }

                                // Returns to the home page and clears navigation history, then
                                // swaps the coloured band for the plain one on the connect page.
                                home.mainFrame.Navigate(home.homeMain);
                                home.ClearHistory();
                                home.homeMain.connectPage.colouredBand.Visibility = Visibility.Collapsed;
                                home.homeMain.connectPage.NoColoured.Visibility = Visibility.Visible;
                            }
                            catch (Exception exc)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "HomeListItem_PreviewMouseDown", exc.Message);
                            }
                            break;
                        case "About":
                            try
                            {
                                // Marks the event handled so no other handling runs. It then
                                // checks the evaluation state, sets the window title from it, and
                                // reloads the connected agents list when it exists. Its log entry
                                // uses different source names from the other cases.
                                e.Handled = true;
                                EvalChecker.CheckEval(false, true, Pelvera.SPInsight.Properties.Resources.DockitSPM, false);
                                if (Core.Common.Product.EvalType == Core.Common.EvalTypeEnum.ExpiredEvalType || Core.Common.Product.EvalType == Core.Common.EvalTypeEnum.EvalType)
                                {
                                    home.Title = "Dockit SharePoint Manager (Evaluation Version)";
                                }
                                else
                                {
                                    home.Title = "Dockit SharePoint Manager ";
                                }

                                if (home.homeMain.connectPage != null && home.homeMain.connectPage.connectedAgents != null)
                                {
                                    home.homeMain.connectPage.connectedAgents.LoadConnectedAgents(false, false);
                                }
                            }
                            catch (Exception exc)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("HomeMainmenu", "agentListBox_SelectionChanged", exc.Message);
                            }
                            break;
                        case "Notification Center":
                            try
                            {
                                // The notification center page is created once and reused. It is
                                // shown in compareFrame, the menu item is collapsed, the first
                                // breadcrumb is hidden and the back control is shown.
                                // breadCrumbList must hold at least one entry. Settings below
                                // follows the same steps with its own page.
                                if (home.homeMain.notificationCenterPage == null)
                                {
                                    home.homeMain.notificationCenterPage = new NotificationCenterPage();
                                }
                                home.homeMain.compareFrame.Navigate(home.homeMain.notificationCenterPage);
                                homeItem.MenuItem = "Collapsed";
                                home.breadCrumbList[0].ItemVisibility = Visibility.Collapsed;
                                home.BackControl.BrowseBackVisibility = Visibility.Visible;
                            }
                            catch (Exception exc)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "HomeListItem_PreviewMouseDown", exc.Message);
                            }
                            break;

                        case "Settings":
                            try
                            {
                                if (home.homeMain.settingsPage == null)
                                {
                                    home.homeMain.settingsPage = new Settings();
                                }
                                home.homeMain.compareFrame.Navigate(home.homeMain.settingsPage);
                                homeItem.MenuItem = "Collapsed";
                                home.breadCrumbList[0].ItemVisibility = Visibility.Collapsed;
                                home.BackControl.BrowseBackVisibility = Visibility.Visible;
                            }
                            catch (Exception exc)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "HomeListItem_PreviewMouseDown", exc.Message);
                            }
                            break;
                        case "Help":
                            try
                            {
                                e.Handled = true;
                                // The help file path is built from the process's current working
                                // directory, so it depends on where the application was started
                                // from.
                                string dockitSPM_Path = Directory.GetCurrentDirectory();
                                string help = dockitSPM_Path + @"\Dockit SharePoint Manager.chm";
                                System.Windows.Forms.Help.ShowHelp(null, help);
                            }
                            catch (Exception exc)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "HomeListItem_PreviewMouseDown", exc.Message);
                            }
                            break;
                    }
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "HomeListItem_PreviewMouseDown", exc.Message);
            }
        }

        /// <summary>
        /// Builds three theme entries each time the list loads and binds them to the toggle
        /// button's Tag ListBox. Each name must match one of the strings ColorChange tests.
        /// </summary>
        void ThemeList_Loaded(object sender, RoutedEventArgs e)
        {
            ToggleButton toggleButton = sender as ToggleButton;
            ListBox themeList = (ListBox)toggleButton.Tag;
            Home Home = Application.Current.MainWindow as Home;
            ObservableCollection<ThemeNotification> themeNotify = new ObservableCollection<ThemeNotification>();

            ThemeNotification d = new ThemeNotification();
            d.ThemeColor = "#2b579a";
            d.ThemeName = "Dark Blue";
            themeNotify.Add(d);

            ThemeNotification g = new ThemeNotification();
            g.ThemeColor = "#414141";
            g.ThemeName = "Dark Gray";
            themeNotify.Add(g);

            ThemeNotification r = new ThemeNotification();
            r.ThemeColor = "#8A3942";
            r.ThemeName = "Dark Red";
            themeNotify.Add(r);

            themeList.DataContext = themeNotify;
        }

        /// <summary>
        /// Handles the click event of 'Change Theme' branding control.
        /// </summary>
        /// <param name="sender">Event instance.</param>
        /// <param name="e">RoutedEventArgs instance.</param>
        private void ThemeButton_Click(object sender, RoutedEventArgs e)
        {
            // Applies the chosen theme's brushes at once and then saves its name and color as the
            // selected theme through ThemeManager. If CreateInstance returns null, the change is
            // applied but not saved.
            try
            {
                Home Home = Application.Current.MainWindow as Home;
                Button button = sender as Button;
                ListBoxItem item = (ListBoxItem)button.TemplatedParent;
                ThemeNotification themeItem = item.Content as ThemeNotification;
                ColorChange(themeItem.ThemeName);
                ThemeManager currTheme = null;
                currTheme = ThemeManager.CreateInstance(false);
                if (currTheme != null)
                {
                    currTheme.theme.ThemeName = themeItem.ThemeName;
                    currTheme.theme.ThemeColor = themeItem.ThemeColor;
                    currTheme.theme.IsSelected = true;
                    currTheme.Save();
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "ThemeButton_Click", exc.Message);
            }
        }


        /// <summary>
        /// Handles the switching of color theme in the application.
        /// </summary>
        /// <param name="CurrTheme">Indicates the color theme selected by the user to be changed in.</param>
        private void ColorChange(string CurrTheme)
        {
            // Replaces two application-level brush resources by key. Elements that use them
            // through DynamicResource update immediately, while StaticResource uses keep the old
            // brush. An unknown theme name leaves both brushes unchanged.
            try
            {
                if (CurrTheme == "Dark Gray")
                {
                    Application.Current.Resources["SPInsightThemeBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#414141");
                    Application.Current.Resources["SPInsightMouseOverBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#6E6E6E");
                }
                else if (CurrTheme == "Dark Blue")
                {
                    Application.Current.Resources["SPInsightThemeBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#2b579a");
                    Application.Current.Resources["SPInsightMouseOverBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#19478A");
                }
                else if (CurrTheme == "Dark Red")
                {
                    Application.Current.Resources["SPInsightThemeBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#8A3942");
                    Application.Current.Resources["SPInsightMouseOverBrush"] = (System.Windows.Media.SolidColorBrush)new BrushConverter().ConvertFrom("#B95661");
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "ColorChange", exc.Message);
            }
        }

        /// <summary>
        /// Handles mouse leave event of theme selection list box.
        /// </summary>
        /// <param name="sender">The source instance.</param>
        /// <param name="e">MouseEventArgs instance.</param>
        private void ThemeListBox_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Closes the theme popup, taken from the ListBox Tag, when the mouse leaves the list.
            try
            {
                ListBox listbox = sender as ListBox;
                Popup popup = (Popup)listbox.Tag;
                if (popup != null)
                {
                    popup.IsOpen = false;
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "ThemeListBox_MouseLeave", exc.Message);
            }
        }

        /// <summary>
        /// Navigates the live compare view back to its compare and settings pages.
        /// </summary>
        /// <param name="sender">The source instance.</param>
        /// <param name="e">MouseEvent Arg event.</param>
        private void telMate_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Sends the compare page frame back to the compare manager and the settings frame back
            // to the explorer. There is no try block, so any exception goes to the caller.
            Home Home = Application.Current.MainWindow as Home;
            if (Home.homeMain != null)
            {
                if (Home.homeMain.liveCompare != null)
                {
                    Home.homeMain.liveCompare.PageFrame.Navigate(Home.homeMain.liveCompare.liveCompareManager);
                }
                if (Home.homeMain.liveCompare != null)
                {
                    Home.homeMain.liveCompare.settingsNavigation.Navigate(Home.homeMain.liveCompare.explorer);
                }
            }
        }

        /// <summary>
        /// Opens the Tag popup whenever the box holds text. Clearing the text does not close it.
        /// </summary>
        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox textbox = sender as TextBox;
            if (textbox.Text.Length > 0)
            {
                Popup popup = (Popup)textbox.Tag;
                popup.IsOpen = true;
            }
        }

        /// <summary>
        /// The checked state picks the target width: 175 when checked and 46 when not.
        /// </summary>
        private void sideToggle_Checked(object sender, RoutedEventArgs e)
        {
            ToggleButton button = sender as ToggleButton;
            if (button.IsChecked.Value)
            {
                widthChange(true, 175);
            }
            else
            {
                widthChange(false, 46);
            }
        }

        /// <summary>
        /// Animates Width to the given value over 150 ms. The target is homeMain's StackBox while
        /// the main frame shows HomeMain, otherwise the context page's HomeSideragrid. When
        /// collapsing, the selected menu item in that panel is also set to "Collapsed", so a
        /// selected item is required.
        /// </summary>
        private void widthChange(bool isChange, int width)
        {
            Home Home = Application.Current.MainWindow as Home;
            if (Home.mainFrame.Content is HomeMain)
            {
                DoubleAnimation animation = new DoubleAnimation();
                animation.To = width;
                animation.Duration = new Duration(TimeSpan.FromMilliseconds(150));
                Storyboard.SetTarget(animation, Home.homeMain.StackBox);
                Storyboard.SetTargetProperty(animation, new PropertyPath(Control.WidthProperty));
                var MyAnimationStoryboard = new Storyboard();
                MyAnimationStoryboard.Children.Add(animation);
                MyAnimationStoryboard.Begin(Home.homeMain.StackBox);
                MetroMenuItem item = (Home.homeMain.agentListBox.SelectedItem as MetroMenuItem);
                if (!isChange)
                {
                    item.MenuItem = "Collapsed";
                }
            }
            else
            {
                DoubleAnimation animation = new DoubleAnimation();
                animation.To = width;
                animation.Duration = new Duration(TimeSpan.FromMilliseconds(150));
                Storyboard.SetTarget(animation, Home.contextPage.HomeSideragrid);
                Storyboard.SetTargetProperty(animation, new PropertyPath(Control.WidthProperty));
                var MyAnimationStoryboard = new Storyboard();
                MyAnimationStoryboard.Children.Add(animation);
                MyAnimationStoryboard.Begin(Home.contextPage.HomeSideragrid);
                MetroMenuItem item = (Home.contextPage.navigation.SelectedItem as MetroMenuItem);
                if (!isChange)
                {
                    item.MenuItem = "Collapsed";
                }
            }
        }

        private void Connect_Toggle_Button_Loaded(object sender, RoutedEventArgs e)
        {
            // Refreshes the cached `home` field, which Popup_KeyDown and
            // SwitchCharacterSetCanceled later read. It then binds the button to the login user
            // name and fills its Tag list with the connection menu.
            home = Application.Current.MainWindow as Home;
            if (home != null)
            {
                System.Windows.Controls.Primitives.ToggleButton t = sender as ToggleButton;
                t.DataContext = home.LoginUserName;
                ListBox list = t.Tag as ListBox;
                LoadConnect(list);
            }
        }
        /// <summary>
        /// Shared across calls and used as the menu ItemsSource. LoadConnect clears it each time,
        /// so it holds only the single "Switch User" entry.
        /// </summary>
        List<MyDataClass> Profile = new List<MyDataClass>();

        private void LoadConnect(ListBox t)
        {
            try
            {
                // List<T> raises no change notifications, so the ListBox only reads the cleared
                // and refilled Profile when ItemsSource is reassigned. Setting it to null and then
                // to a new list first makes each assignment a different object.
                t.ItemsSource = null;

                MyDataClass channel3 = new MyDataClass();
                channel3.Image = @"../Images/switchUser.png";
                channel3.Name = "Switch User";
                Profile.Clear();
                Profile.Add(channel3);

                List<MyDataClass> result = new List<MyDataClass>();

                t.ItemsSource = result;
                t.ItemsSource = Profile;
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResources", "load", exc.Message);
            }
        }

        void InstanceHomeIcon_Loaded(object sender, RoutedEventArgs e)
        {
            // Binds the button to the window's BackControl object and also refreshes the cached
            // `home` field.
            home = Application.Current.MainWindow as Home;
            Button t = sender as Button;
            t.DataContext = home.BackControl;
        }

        void SignOutButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Shows the window's sign-out button, marks all four dashboard sections for
                // refresh, and clears every notification when the notification center page exists.
                home = Application.Current.MainWindow as Home;
                home.SignoutButton.Visibility = Visibility.Visible;
                home.IsDashboardSiteCollectionRefreshNeeded = true;
                home.IsDashboardSiteSummaryRefreshNeeded = true;
                home.IsDashboardPageHitsRefreshNeeded = true;
                home.IsDashboardUserVisitsRefreshNeeded = true;
                if (home.homeMain != null && home.homeMain.notificationCenterPage != null)
                {
                    home.homeMain.notificationCenterPage.ClearAllNotifications();
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "SignOutButton_Click", exc.Message);
            }
        }

        void signOutButton_Loaded(object sender, RoutedEventArgs e)
        {
            Button t = sender as Button;
            Home home = Application.Current.MainWindow as Home;
            // The button's DataContext is the window's SignOutVisible value. The refresh button
            // below is bound the same way to RefreshVisibility.
            t.DataContext = home.SignOutVisible;
        }

        void refreshButton_loaded(object sender, RoutedEventArgs e)
        {
            Button t = sender as Button;
            Home home = Application.Current.MainWindow as Home;
            t.DataContext = home.RefreshVisibility;
        }
        /// <summary>
        /// Works only when a context page exists. It first puts the web, list, user and group
        /// counters into their loading state with blank text. It then shows the chart panels with
        /// the charts hidden, and sends a new chart request.
        /// </summary>
        void refreshButton_Click(object sender, RoutedEventArgs e)
        {
            Home Home = Application.Current.MainWindow as Home;
            if (Home.contextPage != null)
            {
                Home.contextPage.dashboard.webCountTick.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.webCountloading.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.webMainGrid.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.webCountTextBlock.Text = "";
                Home.contextPage.dashboard.listCounttick.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.listCountloading.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.listMainGrid.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.listCountTextBlock.Text = "";
                Home.contextPage.dashboard.userCountTick.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.userCountloading.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.userMaingrid.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.userCountTextBlock.Text = "";
                Home.contextPage.dashboard.groupCountTick.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.groupCountloading.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.groupMainGrid.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.groupCountTextBlock.Text = "";

                Home.contextPage.dashboard.ColumnChartPanelForPageHits.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.ColumnChartForPageHits.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.PieChartPanelForWebApplication.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.pieChartForWebApplication.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.PieChartPanelForQuota.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.pieChartForQuota.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.txtErrorMessageForQuota.Visibility = Visibility.Collapsed;
                Home.contextPage.dashboard.BarChartPanelForTopVisits.Visibility = Visibility.Visible;
                Home.contextPage.dashboard.barChartForTopVisits.Visibility = Visibility.Collapsed;

                int jobId = 0;

                var dbConnString = new DBConnectionString();
                string connectionString = dbConnString.GetConnectionString();
                using (var ctx = new SharePointContext(connectionString))
                {
                    // Takes the uniqueId of the latest "Dashboard" job for the current site URL.
                    // FirstOrDefault leaves jobId at 0 when no job matches.
                    jobId = ctx.Jobs.Where(m => m.JobName == "Dashboard" && m.URL == Home.contextPage.connectAgent.sourceWeb.Url).OrderByDescending(m => m.uniqueId).Select(m => m.uniqueId).FirstOrDefault();
                }
                ReportProperties reportProperities = new ReportProperties("Charts", Home.contextPage.connectAgent.sourceWeb.Url, Convert.ToInt64(Home.contextPage.connectAgent.userId), "");
                CommonFunctions commonFunctionsObj = new CommonFunctions();
                reportProperities.Name = "Chart";
                reportProperities.Url = Home.contextPage.connectAgent.sourceWeb.Url;
                reportProperities.Scope = 0;
                reportProperities.DateRange = "Last N Days";
                reportProperities.Days = 1;
                // The request covers one day back from now. For example, a refresh at 10:00 asks
                // for 10:00 yesterday to 10:00 today, with Days = 1 under "Last N Days".
                reportProperities.StartDate = DateTime.Now.AddDays(-1);
                reportProperities.EndDate = DateTime.Now;
                reportProperities.UserId = Convert.ToInt64(Home.contextPage.connectAgent.userId);
                reportProperities.Category = "WebInstance";
                commonFunctionsObj.SendMessage(reportProperities, jobId);
            }
        }

        private void CloseBand(object sender, MouseButtonEventArgs e)
        {
            Home Home = Application.Current.MainWindow as Home;
            // Sets the shared MyHub flags before rebuilding the compare page. The current
            // liveCompare instance is read for its settings before it is replaced, so it must
            // already exist.
            MyHub.IsEditScheduleTaskRun = false;
            MyHub.isLiveCompareCancelled = true;
            Home.homeMain.liveCompare.liveSettings = LiveCompareSettings.CreateInstance("", TaskType.T301.ToString(), Pelvera.SPInsight.Core.TaskManagerBase.TasksFolderPath);
            Home.homeMain.liveCompare = new LiveCompare(Home.homeMain.liveCompare.liveSettings, false);
            Home.homeMain.compareFrame.Navigate(Home.homeMain.liveCompare);
            // Hides the first breadcrumb and shows the back control, the same steps the
            // Notification Center and Settings menu cases take.
            Home.breadCrumbList[0].ItemVisibility = Visibility.Collapsed;
            Home.BackControl.BrowseBackVisibility = Visibility.Visible;
        }

        #endregion Private Methods

        private void Canvas_MouseLeave(object sender, MouseButtonEventArgs e)
        {
            try
            {
                Home Home = Application.Current.MainWindow as Home;
                // Clears every notification at once and resets the menu count and the bell count
                // to zero, collapsing the badge. Unlike RemoveNotification, this sets the counts
                // directly instead of lowering them.
                Home.NotificationCenter.Clear();
                if (Home.Menu != null && Home.Menu.Menu != null)
                    Home.Menu.Menu[2].TaskCount = 0;
                if (Home.NotifyCenterCount.Count > 0)
                {
                    Home.NotifyCenterCount[0].TaskCount = 0;
                    Home.NotifyCenterCount[0].Visible = Visibility.Collapsed;
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "TextBlock_MouseDown", exc.Message);
            }
        }
        void Publish_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                TextBlock publishTextBlock = sender as TextBlock;
                ListBoxItem item = (ListBoxItem)publishTextBlock.TemplatedParent;
                NotificationCenter center = item.Content as NotificationCenter;
                // The TextBlock text must be an absolute URI, or the Uri constructor throws. In
                // that case nothing opens and the notification is not removed.
                Uri uriValue = new Uri(publishTextBlock.Text);
                Process.Start(new ProcessStartInfo(uriValue.AbsoluteUri));
                // Passing true also removes the matching "Report Started" entry and lowers the
                // counts for it, the same as after Bd_Click.
                RemoveNotification(center, true);
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GenericResource", "publishTextBlock_MouseLeftButtonDown", exc.Message);
            }
        }
    }
}
