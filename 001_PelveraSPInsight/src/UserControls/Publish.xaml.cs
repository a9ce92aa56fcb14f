/*
 * Exports a report to an .xlsx file in the user's app-data folder and uploads it into a SharePoint
 * library that the user names by URL. A click dispatches PublishReport to the UI thread.
 * PublishReport checks the library URL on a worker thread through IsValidPublishUrl and expands
 * the file-name template. It then builds the workbook from live-compare nodes, a fixed or supplied
 * SQL query, the inventory tree or a report loader, and hands the file to PublishFileToLibrary in
 * a background task. PublishFileToLibrary applies the chosen overwrite rule and calls PublishFile,
 * which saves the bytes and updates the main window's notification list. The constructor used
 * decides the mode, and its fields, plus the connected web cached in web, are shared by all these
 * steps.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;

using System.Data.SqlClient;

using Pelvera.SPInsight.Core;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Pages;
using System.Net;
using System.Web;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Common;
using System.Data.Entity;

namespace Pelvera.SPInsight.UserControls
{
    public partial class Publish : Window
    {
        /// <summary>
        /// Report title used in the file-name template, the local export path, the choice of SQL
        /// branch and the notification entries; in live-compare mode it comes from the task name.
        /// </summary>
        internal string reportName = "";
        /// <summary>
        /// When empty, the target list is resolved from the URL itself; otherwise it is looked up
        /// by this name in the web's Lists collection.
        /// </summary>
        internal string libraryName = "";
        /// <summary>
        /// Set only by the live-compare constructor and passed to the browse dialog in HTML mode.
        /// </summary>
        internal string topSiteUrl = "";
        /// <summary>
        /// Name given to the uploaded file; it is built in PublishReport and read back in
        /// PublishFileToLibrary and PublishFile, and is separate from the local export path, which
        /// is always named after reportName.
        /// </summary>
        internal string exportFileName = "";
        /// <summary>
        /// Live-compare settings; stays null in view-result mode, which makes the HTML license
        /// lookup keep its Premium defaults.
        /// </summary>
        internal LiveCompareSettings Settings;
        /// <summary>
        /// Rebuilt on every IsValidPublishUrl call from the task's stored source credential and
        /// provider.
        /// </summary>
        internal HttpRequestManager SourceRequestManager;
        internal ReportProperties rp;
        internal TaskSettings tasksettings;
        /// <summary>
        /// Connection kept between validations so a repeated check of the same URL reuses it; it is
        /// replaced when the URL differs from its Url.
        /// </summary>
        internal SPWeb web;
        string taskFileName;
        /// <summary>
        /// Domain user whose stored credential opens the HTML-mode connections; empty in
        /// view-result mode.
        /// </summary>
        string userName = "";
        int jobId;

        /// <summary>
        /// Matches any character outside the class in its pattern; it is applied after the angle
        /// brackets are stripped, so a name such as Report_1 matches on its underscore and is
        /// reported as invalid.
        /// </summary>
        System.Text.RegularExpressions.Regex rx = new System.Text.RegularExpressions.Regex(@"[^a-zA-Z0-9\s-><]");
        /// <summary>
        /// Non-null only in view-result mode; supplies the task name, the report query, the job id
        /// and the result tree used by the snapshot export.
        /// </summary>
        Pages.ViewResult _viewResult;

        /// <summary>
        /// HTML selects the live-compare export and a dedicated connection; any other value uses
        /// the main window's shared request manager.
        /// </summary>
        ExportType exportType;
        List<SPTreeNodeInformation> nodeInformations;
        SPTreeNodeType nodeType;

        /// <summary>
        /// For setting the values from view result.
        /// </summary>
        /// <param name="jobId">Job id</param>
        public Publish(string reportName, int jobId, Pages.ViewResult viewResult)
        {
            InitializeComponent();
            // View-result mode: exportType keeps the enum's default value, and Settings,
            // topSiteUrl and userName are left unset.
            this.reportName = reportName;
            this.jobId = jobId;
            this._viewResult = viewResult;
        }

        /// <summary>
        /// For setting the values from live compare results
        /// </summary>
        /// <param name="settings">LiveCompareSettings</param>
        public Publish(List<SPTreeNodeInformation> informations, SPTreeNodeType nodeType, ExportType exportType, LiveCompareSettings settings)
        {
            InitializeComponent();
            this.exportType = exportType;
            nodeInformations = informations;
            this.nodeType = nodeType;
            Settings = settings;
            // Reads SiteDetails[0], so the settings must hold at least one site; its source URL
            // and user feed the browse dialog and HTML-mode connections.
            topSiteUrl = settings.SiteDetails[0].SourceSite.URL;
            userName = settings.SiteDetails[0].SourceSite.DomainUserName;
            // The task name doubles as the report name, which later also serves as the fallback
            // name for loading TaskSettings.
            reportName = settings.TaskName;
            taskFileName = settings.TaskType;
        }

        /// <summary>
        /// Returns true only when the URL resolves to a list on the same site collection as the
        /// connected web; any failure while connecting is logged and yields false.
        /// </summary>
        private bool IsValidPublishUrl(string givenUrl, string givenUrlTag)
        {
            bool isValid = true;
            try
            {
                NetworkCredential creden = null;
                string webUrl = "";
                string url = "";
                string urlTag = "";
                url = givenUrl;
                // The tag is compared with the decoded URL below; when they are equal the
                // list-type check is skipped.
                if (givenUrlTag != null)
                {
                    urlTag = Convert.ToString(givenUrlTag);
                }
                // A trailing '%' suggests the text is still escaped, so it is unescaped before the
                // generic decode below.
                if (url.EndsWith("%"))
                {
                    url = Uri.UnescapeDataString(url);
                }
                if (url.EndsWith("/"))
                {
                    url = url.TrimEnd(new char[] { '/' });
                }
                // HttpUtility.UrlDecode turns %20 and '+' into spaces, so the URL compared with
                // web.Url is the readable form.
                url = System.Web.HttpUtility.UrlDecode(url);
                try
                {
                    string taskName = "";
                    // Prefers the view result's task name and falls back to reportName, the same
                    // order PublishReport uses for the license lookup.
                    if (_viewResult != null && _viewResult.rp != null && _viewResult.rp.TaskName != null && _viewResult.rp.TaskName != "")
                    {
                        taskName = _viewResult.rp.TaskName;
                    }
                    else
                    {
                        taskName = reportName;
                    }
                    tasksettings = TaskSettings.CreateInstance(taskName, "");
                    string separator = "\\";
                    // Leading backslashes are removed so that a user stored as "\name" matches the
                    // key used by the credential store lookup.
                    tasksettings.SourceSite.DomainUserName = tasksettings.SourceSite.DomainUserName.TrimStart(separator.ToCharArray());
                    creden = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(tasksettings.SourceSite.DomainUserName);
                    SourceRequestManager = new HttpRequestManager(creden, RequestParityProvider.GetRequestParity(), tasksettings.SourceSite.Provider);
                    string connectedUrl = "";
                    // This first connection only supplies the top site URL that the cached web
                    // must share.
                    SPWeb urlWeb = SourceRequestManager.Connect(url, ref connectedUrl, null);
                    string topSite = urlWeb.TopSiteUrl;
                    // Reconnects only when there is no cached web or the URL differs from it;
                    // otherwise the earlier connection is reused.
                    if (web == null)
                    {
                        web = SourceRequestManager.Connect(url, ref webUrl, null);
                    }
                    else if (url != web.Url)
                    {
                        web = SourceRequestManager.Connect(url, ref webUrl, null);
                    }
                    // A web from another site collection fails the check, and the method returns
                    // false at once.
                    if (web.TopSiteUrl != topSite)
                    {
                        isValid = false;
                    }
                }
                catch (Exception ex)
                {
                    isValid = false;
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidPublishUrl", ex.Message);
                }
                if (!isValid)
                {
                    return false;
                }
                // A URL equal to the web's own URL points at the site rather than a list, so it
                // starts out invalid.
                if (url == web.Url)
                {
                    isValid = false;
                }
                // Unless the tag already equals the URL, the result is decided here alone: only a
                // remote object of type List whose BaseType is 1 passes, and anything else fails.
                if (urlTag == "" || urlTag != url)
                {
                    RemoteObjectType objectType = default(RemoteObjectType);
                    object remoteObject = web.GetRemoteObject(url, ref objectType);
                    if (objectType == RemoteObjectType.List)
                    {
                        SPList list = (SPList)remoteObject;
                        if (list.BaseType == 1)
                        {
                            isValid = true;
                        }
                        else
                        {
                            isValid = false;
                        }
                    }
                    else
                    {
                        isValid = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception in the list lookup is logged, and the value reached so far is
                // returned.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidPublishUrl", ex.Message);
            }
            return isValid;
        }

        /// <summary>
        /// Runs PublishReport on the window's dispatcher, because it reads and writes controls
        /// directly.
        /// </summary>
        internal async Task PublishAction()
        {
            await Dispatcher.BeginInvoke(new Action(PublishReport));
        }

        private void publish_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Starts the publish without waiting for it, so the click handler returns at once;
                // the try block only covers starting the task.
                Task.Run(async () => { await PublishAction(); });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "publish_Click", ex.Message);
            }
        }

        private void radioButton_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Both modes show the same template; PublishReport expands the ReportName and
            // Timestamp tokens later.
            if (exportType == ExportType.HTML)
            {
                browseList.Text = "<ReportName>-<Timestamp>";
                return;
            }
            browseList.Text = "<ReportName>-<Timestamp>";
        }

        private void browse_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Hides any earlier validation message before the modal dialog opens.
                oviewTextChk.Visibility = Visibility.Hidden;
                if (exportType == ExportType.HTML)
                {
                    // HTML mode gives the dialog the source site and user so it can browse with
                    // that account; the other mode uses the shorter constructor.
                    BrowseDialogForPublish browseDialog = new BrowseDialogForPublish(this, BrowseType.BrowseForPublish, topSiteUrl, userName, exportType);
                    browseDialog.Owner = this;
                    browseDialog.Activate();
                    browseDialog.ShowDialog();
                }
                else
                {
                    BrowseDialogForPublish browseDialog = new BrowseDialogForPublish(this, BrowseType.BrowseForPublish);
                    browseDialog.Owner = this;
                    browseDialog.Activate();
                    browseDialog.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "browse_Click", ex.Message);
            }
        }

        private void closeButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void titleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DragMove();
        }

        private void helpButton_Click(object sender, RoutedEventArgs e)
        {
            // Looks for the help file next to the running executable and opens its publish topic
            // only if the file exists.
            string helpFile = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
            if (File.Exists(helpFile))
            {
                System.Windows.Forms.Help.ShowHelp(null, helpFile, "/configuration/publish-data.htm");
            }
        }

        private void SPUrl_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Typing in either field clears the previous validation message.
            oviewTextChk.Visibility = Visibility.Hidden;
        }

        private void browseList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            oviewTextChk.Visibility = Visibility.Hidden;
        }

        private async void PublishReport()
        {
            // Shows the progress panel first; each failure path below collapses it again and shows
            // a message in oviewTextChk.
            exportPanel.Visibility = Visibility.Visible;
            // Marks the shared hub so that the task list is refreshed.
            MyHub.isTaskRefreshNeeded = true;
            oviewTextChk.Visibility = Visibility.Hidden;
            try
            {
                if (SPUrl.Text.Trim() == "")
                {
                    oviewTextChk.Visibility = Visibility.Visible;
                    oviewTextChk.Text = "Library Location is blank or invalid.";
                    exportPanel.Visibility = Visibility.Collapsed;
                    return;
                }
                string givenUrl = SPUrl.Text.Trim();
                // The Tag is passed to IsValidPublishUrl, where it is compared with the decoded
                // URL.
                string givenUrlTag = Convert.ToString(SPUrl.Tag);
                if (givenUrl.EndsWith("/"))
                {
                    givenUrl = givenUrl.TrimEnd(new char[] { '/' });
                }
                givenUrl = System.Web.HttpUtility.UrlDecode(givenUrl);
                bool result = false;

                // Validation opens network connections, so it runs on a worker thread while the UI
                // stays responsive.
                await Task.Run(() => { result = IsValidPublishUrl(givenUrl, givenUrlTag); });

                if (result == false)
                {
                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        oviewTextChk.Visibility = Visibility.Visible;
                        oviewTextChk.Text = "Library Location is blank or invalid.";
                        exportPanel.Visibility = Visibility.Collapsed;
                    }));
                }
                // TrimStart with an empty array trims whitespace, so a name of only spaces is
                // rejected.
                if (browseList.Text.TrimStart(new char[0]) == "")
                {
                    oviewTextChk.Visibility = Visibility.Visible;
                    oviewTextChk.Text = "File Name is blank or invalid.";
                    exportPanel.Visibility = Visibility.Collapsed;
                    return;
                }
                // The export and upload run only after the URL has passed validation.
                if (result == true)
                {
                    string fileUrl;
                    string exportFilePath;
                    // View-result mode always expands tokens. For example, a report named "Site
                    // Users" with the default template becomes "Site Users-" followed by the
                    // 15-character yyyyMMdd-HHmmss stamp.
                    if (_viewResult != null)
                    {
                        exportFileName = browseList.Text.TrimStart(new char[0]);

                        if (exportFileName.TrimStart(new char[0]) != "")
                        {
                            exportFileName = exportFileName.Replace("<", "");
                            exportFileName = exportFileName.Replace(">", "");
                            exportFileName = exportFileName.Replace("ReportName", reportName);
                            exportFileName = exportFileName.Replace("Timestamp", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                            // A name with a character matched by rx, or an empty one, shows the
                            // message, but .xlsx is still appended below.
                            if (rx.IsMatch(exportFileName.TrimStart(new char[0])))
                            {
                                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    oviewTextChk.Visibility = Visibility.Visible;
                                    oviewTextChk.Text = "File Name is blank or invalid.";
                                    exportPanel.Visibility = Visibility.Collapsed;
                                }));
                            }
                            else if (exportFileName.TrimStart(new char[0]) == "")
                            {
                                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    oviewTextChk.Visibility = Visibility.Visible;
                                    oviewTextChk.Text = "File Name is blank or invalid.";
                                    exportPanel.Visibility = Visibility.Collapsed;
                                }));
                            }
                            else
                            {
                                await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    oviewTextChk.Visibility = Visibility.Hidden;
                                }));
                            }
                            exportFileName = exportFileName.TrimStart(new char[0]) + ".xlsx";
                        }
                        else
                        {
                            await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                oviewTextChk.Visibility = Visibility.Visible;
                                oviewTextChk.Text = "File Name is blank or invalid.";
                                exportPanel.Visibility = Visibility.Collapsed;
                            }));
                        }
                    }
                    else
                    {
                        // In the other mode only the exact default template is expanded; any
                        // edited text is used as typed.
                        if (browseList.Text == "<ReportName>-<Timestamp>")
                        {
                            exportFileName = browseList.Text.TrimStart(new char[0]);
                            exportFileName = exportFileName.Replace("<", "");
                            exportFileName = exportFileName.Replace(">", "");
                            exportFileName = exportFileName.Replace("ReportName", reportName);
                            exportFileName = exportFileName.Replace("Timestamp", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                            exportFileName = exportFileName + ".xlsx";
                        }
                        else
                        {
                            // No extension is added here; PublishFileToLibrary appends .xlsx when
                            // the name lacks it.
                            exportFileName = browseList.Text.TrimStart(new char[0]);
                        }
                    }

                    fileUrl = "";
                    try
                    {
                        // The main window provides the shared request manager for non-HTML
                        // connections.
                        Home _home = Application.Current.MainWindow as Home;
                        await Task.Run(async () =>
                        {
                            if (givenUrl.EndsWith("/"))
                            {
                                givenUrl = givenUrl.TrimEnd(new char[] { '/' });
                            }
                            givenUrl = System.Web.HttpUtility.UrlDecode(givenUrl);
                            SPWeb listWeb = null;
                            // HTML mode opens its own connection with the stored credential of
                            // userName and the default authentication mode; fileUrl receives the
                            // connected URL.
                            if (exportType == ExportType.HTML)
                            {
                                var creden = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(userName);
                                var httpRequestManager = new HttpRequestManager(creden, RequestParityProvider.GetRequestParity(), default(SPAuthenticationMode));
                                listWeb = httpRequestManager.Connect(givenUrl, ref fileUrl, null);
                            }
                            else
                            {
                                listWeb = _home.homePage.siteExplorer.requestManger.Connect(givenUrl, ref fileUrl, null);
                                RemoteObjectType objectType = default(RemoteObjectType);
                                listWeb.GetRemoteObject(givenUrl, ref objectType);
                                // The shared connection must resolve to a list; otherwise the
                                // panel closes and the user is asked for a list URL.
                                if (objectType != RemoteObjectType.List)
                                {
                                    await Dispatcher.BeginInvoke(new Action(() =>
                                    {
                                        exportPanel.Visibility = Visibility.Collapsed;
                                        oviewTextChk.Visibility = Visibility.Visible;
                                        oviewTextChk.Text = "Please enter a list url.";
                                    }));
                                }
                            }
                        });
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "publish_Click", ex.Message);
                    }

                    // The workbook is always written locally as UserAppDataPath\reportName.xlsx,
                    // whatever upload name the user chose.
                    var filepath = TaskManagerBase.UserAppDataPath;
                    exportFilePath = string.Empty;
                    exportFilePath = string.Format("{0}\\{1}.xlsx", filepath, reportName);
                    try
                    {
                        string connectionString = new DBConnectionString().GetConnectionString();
                        // Premium is used unless a provisioned agent row for the task's source
                        // agent supplies a license type.
                        EvalTypeEnum AgentLicenseType = EvalTypeEnum.Premium;
                        string taskName = "";
                        if (_viewResult != null && _viewResult.rp != null && _viewResult.rp.TaskName != null && _viewResult.rp.TaskName != "")
                        {
                            taskName = _viewResult.rp.TaskName;
                        }
                        else
                        {
                            taskName = reportName;
                        }
                        TaskSettings taskSettings = TaskSettings.CreateInstance(taskName, "");
                        if (taskSettings != null)
                        {
                            string agentName = taskSettings.SourceAgent.AgentName;
                            string agentPortNumber = taskSettings.SourceAgent.AgentPortNumber;
                            using (var dbContext = new SharePointContext(connectionString))
                            {
                                // The agent row is found by matching both server name and port
                                // from the task's source agent settings.
                                ProvisionAgent agent = dbContext.ProvisionAgents.Where(m => m.ServerName == agentName && m.Port == agentPortNumber).FirstOrDefault();
                                AgentLicenseType = (EvalTypeEnum)agent.LicenseType;
                            }
                        }

                        if (exportType == ExportType.HTML)
                        {
                            // Live-compare export: the source and target agent licenses are looked
                            // up separately and passed to the exporter.
                            exportFilePath = string.Format("{0}\\{1}.xlsx", filepath, reportName);
                            EvalTypeEnum isLicenseSourceAgent = EvalTypeEnum.Premium;
                            EvalTypeEnum isLicenseTargetAgent = EvalTypeEnum.Premium;
                            if (Settings != null)
                            {
                                // Reads SiteDetails[0] and SiteDetails[1], so live-compare
                                // settings must describe two sites.
                                string entity1AgentName = Settings.SiteDetails[0].SourceAgent.AgentName;
                                string entity2AgentName = Settings.SiteDetails[1].SourceAgent.AgentName;
                                string entity1AgentPort = Settings.SiteDetails[0].SourceAgent.AgentPortNumber;
                                string entity2AgentPort = Settings.SiteDetails[1].SourceAgent.AgentPortNumber;
                                using (var dbContext = new SharePointContext(connectionString))
                                {
                                    ProvisionAgent sourceAgent = dbContext.ProvisionAgents.Where(m => m.ServerName == entity1AgentName && m.Port == entity1AgentPort).FirstOrDefault();
                                    isLicenseSourceAgent = (EvalTypeEnum)sourceAgent.LicenseType;
                                    ProvisionAgent targetAgent = dbContext.ProvisionAgents.Where(m => m.ServerName == entity2AgentName && m.Port == entity2AgentPort).FirstOrDefault();
                                    // When no row matches the second agent, the target takes the
                                    // source agent's license type.
                                    isLicenseTargetAgent = (EvalTypeEnum)(targetAgent ?? sourceAgent).LicenseType;
                                }
                            }
                            ProgressStatusDialog progress = new ProgressStatusDialog();
                            // The exporter writes the comparison of the chosen nodes while the
                            // progress dialog runs CompareExcel; the using block disposes the
                            // exporter when ShowDialog returns.
                            using (XlsxExporter _exporter = new XlsxExporter(progress, connectionString, exportFilePath, nodeInformations, nodeType, Product.EvalType))
                            {
                                _exporter.entity1AgentLicenseType = isLicenseSourceAgent;
                                _exporter.entity2AgentLicenseType = isLicenseTargetAgent;
                                progress.ShowDialog(async () => { await _exporter.CompareExcel(); });
                            }
                        }
                        else if (_viewResult.reportQuery == "")
                        {
                            // View-result mode without a stored query: the report name decides
                            // between fixed SQL, a snapshot tree export and the generic report
                            // loader, all off the UI thread.
                            await Task.Run(async () =>
                            {
                                // These five reports each read a summary table fully joined to its
                                // site-detail table, so rows without a match on either side still
                                // appear.
                                if (reportName == "Disabled Users in AD" || reportName == "Deleted Users in AD" || reportName == "Limited Access Permissions" || reportName == "Content Type Utilization" || reportName == "Taxonomy Terms Utilization")
                                {
                                    string strAllUserSites = "";
                                    if (reportName == ("Disabled Users in AD"))
                                    {
                                        strAllUserSites = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDisabledUsersInAD u full join ReportDisabledSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                                    }
                                    else if (reportName == ("Taxonomy Terms Utilization"))
                                    {
                                        strAllUserSites = "Select u.[Term], u.[Term_Path], u.[Term_Set], u.[Group], u.[Term_Store], s.[URL], s.[Title], s.[List_URL], s.[Content_Type], s.[Column_Name] from ReportTaxonomyTermsUtilization u full join ReportTaxonomyTermsDetails s on u.[Term_ID]=s.[Term_ID]";
                                    }
                                    else if (reportName == ("Content Type Utilization"))
                                    {
                                        strAllUserSites = "Select u.[Content_Type], u.[Parent_Name], u.[Group_Name], s.[URL], s.[Title], s.[List_Item_Usage_Count], s.[Total_List_Items_Count], s.[List_Items_Share] from ReportContentTypeUtilization u full join ReportSiteContentDetails s on u.[Content_Type_ID]= s.[Content_Type_ID]";
                                    }
                                    else if (reportName == ("Limited Access Permissions"))
                                    {
                                        strAllUserSites = "Select u.[Login_Name], u.[Display_Name], u.[Account_Type], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Levels] from ReportLimitedAccessPermissions u full join ReportLimitedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                                    }
                                    else if (reportName == ("Deleted Users in AD"))
                                    {
                                        strAllUserSites = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDeletedUsersInAD u full join ReportDeletedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                                    }
                                    // The reader feeds CreateWorksheetWithSql, and both the reader
                                    // and the connection are closed only after the sheet is
                                    // written.
                                    SqlDataReader reader = null;
                                    SqlCommand command = new SqlCommand();
                                    SqlConnection con = new SqlConnection();
                                    con = new SqlConnection(connectionString);
                                    con.Open();
                                    command = new SqlCommand();
                                    command.Connection = con;
                                    command.CommandText = strAllUserSites;
                                    reader = command.ExecuteReader();

                                    XlsxExporter xlexporter = new XlsxExporter();
                                    xlexporter.excelFileName = exportFilePath;
                                    xlexporter.AgentLicenseType = AgentLicenseType;
                                    var resultDetails = new ReportResultDetails(reportName, jobId, exportFilePath, _viewResult);
                                    resultDetails.AgentLicenseType = AgentLicenseType;
                                    // Column headers come from ReportResultDetails for the same
                                    // report name, so they line up with the selected columns.
                                    xlexporter.CreateWorksheetWithSql(reportName, reader, resultDetails.GetReportExportHeaders());
                                    reader.Close();
                                    con.Close();
                                }
                                else if (reportName == "SharePoint Snapshot")
                                {
                                    // The snapshot export reads the selected tree node from the
                                    // view's controls, so it runs on the UI thread.
                                    await Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                                    {
                                        ProgressStatusDialog progress = new ProgressStatusDialog();
                                        // The path is resultContainer, then the InventoryViewForm,
                                        // then the InventoryViewerTreeView; any missing or
                                        // mistyped level skips the export silently.
                                        if (_viewResult.resultContainer.Children.Count > 0)
                                        {
                                            InventoryViewForm inventoryView = _viewResult.resultContainer.Children[0] as InventoryViewForm;
                                            if (inventoryView != null && inventoryView.treeContainer.Children.Count > 0)
                                            {
                                                InventoryViewerTreeView treeView = inventoryView.treeContainer.Children[0] as InventoryViewerTreeView;
                                                if (treeView != null)
                                                {
                                                    TreeViewItemData selectedItem = treeView.inventoryTree.SelectedItem as TreeViewItemData;
                                                    // A root node has no parent, so 0 is passed as its
                                                    // parent id.
                                                    int parentId = 0;
                                                    if (selectedItem.CurrentParent != null)
                                                    {
                                                        parentId = selectedItem.CurrentParent.UniqueId.Value;
                                                    }
                                                    // Exports the selected node and its subtree for this
                                                    // job, passing its id, its parent id and whether it
                                                    // is a container.
                                                    using (XlsxExporter _exporter = new XlsxExporter(progress, connectionString, exportFilePath, jobId, selectedItem.NodeType, ExportType.XLSX, selectedItem.UniqueId, parentId, selectedItem.IsContainer, Product.EvalType))
                                                    {
                                                        progress.ShowDialog(async () => { await _exporter.ExportExcel(); });
                                                    }
                                                }
                                            }
                                        }
                                    }));
                                }
                                else
                                {
                                    // Any other report is built by ReportResultDetails in export
                                    // mode, writing to exportFilePath.
                                    var resultDetails = new ReportResultDetails(reportName, jobId, exportFilePath, _viewResult);
                                    resultDetails.Type = ResultType.Export;
                                    resultDetails.AgentLicenseType = AgentLicenseType;
                                    // Task name priority: the view's task settings, then the task
                                    // selected in the task list, then the view's own TaskName,
                                    // then the report name.
                                    if (((_viewResult != null) && (_viewResult.rp != null)) && ((_viewResult.rp.TaskName != null) && (_viewResult.rp.TaskName != "")))
                                    {
                                        resultDetails.TaskName = _viewResult.rp.TaskName;
                                    }
                                    else if (((_viewResult != null) && (_viewResult.taskList != null)) && (_viewResult.taskList.view.selectedItem != null))
                                    {
                                        resultDetails.TaskName = _viewResult.taskList.view.selectedItem.TaskName;
                                    }
                                    else if ((_viewResult != null) && (_viewResult.TaskName != ""))
                                    {
                                        resultDetails.TaskName = _viewResult.TaskName;
                                    }
                                    else
                                    {
                                        resultDetails.TaskName = reportName;
                                    }
                                    await resultDetails.LoadReportDetails();
                                }
                            });
                        }
                        else
                        {
                            // A stored query is run as given, with the view's job id bound to
                            // @jobId, and its rows become a single worksheet.
                            string query = _viewResult.reportQuery;
                            SqlDataReader reader = null;
                            SqlCommand command = new SqlCommand();
                            SqlConnection con = new SqlConnection();
                            con = new SqlConnection(connectionString);
                            con.Open();
                            command = new SqlCommand();
                            command.Connection = con;
                            command.CommandText = query;
                            command.Parameters.AddWithValue("@jobId", _viewResult.jobId);
                            reader = command.ExecuteReader();
                            XlsxExporter xlexporter = new XlsxExporter();
                            xlexporter.excelFileName = exportFilePath;
                            xlexporter.AgentLicenseType = AgentLicenseType;

                            var resultDetails = new ReportResultDetails(reportName, jobId, exportFilePath, _viewResult);
                            // Same task-name priority as the generic branch, so the export headers
                            // resolve identically.
                            if (((_viewResult != null) && (_viewResult.rp != null)) && ((_viewResult.rp.TaskName != null) && (_viewResult.rp.TaskName != "")))
                            {
                                resultDetails.TaskName = _viewResult.rp.TaskName;
                            }
                            else if (((_viewResult != null) && (_viewResult.taskList != null)) && (_viewResult.taskList.view.selectedItem != null))
                            {
                                resultDetails.TaskName = _viewResult.taskList.view.selectedItem.TaskName;
                            }
                            else if ((_viewResult != null) && (_viewResult.TaskName != ""))
                            {
                                resultDetails.TaskName = _viewResult.TaskName;
                            }
                            else
                            {
                                resultDetails.TaskName = reportName;
                            }
                            resultDetails.AgentLicenseType = AgentLicenseType;
                            xlexporter.CreateWorksheetWithSql(reportName, reader, resultDetails.GetReportExportHeaders());
                            reader.Close();
                            con.Close();
                        }

                        // The upload runs in a task that is not awaited, so PublishReport finishes
                        // before the file reaches the library.
                        Task.Run(async () =>
                        {
                            bool published = await PublishFileToLibrary(exportFilePath);
                            // The local copy is removed only after a successful upload; on failure
                            // it stays in the app-data folder.
                            if (published && File.Exists(exportFilePath))
                            {
                                File.Delete(exportFilePath);
                            }
                        });
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "PublishAction", ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "PublishAction", ex.Message);
            }
        }

        /// <summary>
        /// Uploads the local file at path under exportFileName, following the overwrite option. It
        /// returns true only when PublishFile reports success; every other path, including a caught
        /// exception, returns false.
        /// </summary>
        private async Task<bool> PublishFileToLibrary(string path)
        {
            bool success = false;
            try
            {
                string checkCondition = "";
                string url = "";
                string webUrl = "";
                string fileName = "";
                Home _home = null;

                // Control values and the main window are read on the UI thread because this method
                // runs on a worker thread.
                await Dispatcher.BeginInvoke(new Action(() =>
                {
                    url = SPUrl.Text.TrimEnd(new char[0]);
                    fileName = exportFileName.ToString().TrimEnd(new char[0]);
                    // A typed name such as "Audit" is uploaded as "Audit.xlsx"; a name already
                    // containing ".xlsx" is left unchanged.
                    if (!fileName.Contains(".xlsx"))
                        fileName = fileName + ".xlsx";
                    _home = Application.Current.MainWindow as Home;
                }));

                if (url.EndsWith("/"))
                {
                    url = url.TrimEnd(new char[] { '/' });
                }
                url = System.Web.HttpUtility.UrlDecode(url);
                SPWeb publishWeb = null;
                // The connection rule matches PublishReport: HTML mode uses userName's credential
                // and any other mode uses the shared request manager.
                if (exportType == ExportType.HTML)
                {
                    var creden = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(userName);
                    var httpRequestManager = new HttpRequestManager(creden, RequestParityProvider.GetRequestParity(), default(SPAuthenticationMode));
                    publishWeb = httpRequestManager.Connect(url, ref webUrl, null);
                }
                else
                {
                    publishWeb = _home.homePage.siteExplorer.requestManger.Connect(url, ref webUrl, null);
                }
                SPList list = null;
                if (url.EndsWith("/"))
                {
                    url = url.TrimEnd(new char[] { '/' });
                }
                url = System.Web.HttpUtility.UrlDecode(url);
                // With no library name, the list is resolved from the URL the user entered.
                if (libraryName == "")
                {
                    list = publishWeb.GetList(url);
                }
                else
                {
                    list = publishWeb.Lists[libraryName];
                }
                // Uploads proceed when the URL resolves to an existing folder, or unconditionally
                // on a web whose major version is 12; otherwise nothing is uploaded and false is
                // returned.
                SPFolder folder = publishWeb.GetFolder(url);
                int webVersion = publishWeb.Version.Major;
                if ((folder.Exists == true) || (webVersion == 12))
                {
                    // If no option is checked, checkCondition stays empty and none of the branches
                    // below runs.
                    await Dispatcher.BeginInvoke(new Action(delegate
                    {
                        if (rdDonotOverWrite.IsChecked == true)
                        {
                            checkCondition = "DoNotOverWrite";
                        }
                        else if (rdOverWrite.IsChecked == true)
                        {
                            checkCondition = "OverWrite";
                        }
                        else if (rdNewVersion.IsChecked == true)
                        {
                            checkCondition = "newVersion";
                        }
                    }));
                    // Uploads only when GetFile returns null for the target path; otherwise the
                    // user is told that the file exists.
                    if (checkCondition == "DoNotOverWrite")
                    {
                        var doNotOverWriteFile = publishWeb.GetFile(url + "/" + fileName);
                        if (doNotOverWriteFile == null)
                        {
                            success = await PublishFile(path, fileName, list, webVersion);
                        }
                        else
                        {
                            await Dispatcher.BeginInvoke(new Action(delegate
                            {
                                exportPanel.Visibility = Visibility.Collapsed;
                                oviewTextChk.Text = "File '" + fileName + "' already exists.";
                                oviewTextChk.Visibility = Visibility.Visible;
                            }));
                        }
                    }
                    else if (checkCondition == "OverWrite")
                    {
                        // Overwrite uploads directly; PublishFile deletes the existing file first.
                        success = await PublishFile(path, fileName, list, webVersion);
                    }
                    else if (checkCondition == "newVersion")
                    {
                        // When the file exists and is checked out, the upload is refused because
                        // saving would need a check-in first.
                        var newVersionFile = publishWeb.GetFile(url + "/" + fileName);
                        if (newVersionFile != null)
                        {
                            // A non-null file whose Exists is false falls through with nothing
                            // uploaded, so the method returns false.
                            if (newVersionFile.Exists)
                            {
                                if (newVersionFile.IsCheckedOut)
                                {
                                    await Dispatcher.BeginInvoke(new Action(delegate
                                    {
                                        exportPanel.Visibility = Visibility.Collapsed;
                                        oviewTextChk.Visibility = Visibility.Visible;
                                        oviewTextChk.Text = string.Concat("File '", fileName, "' already exists and is checked out. Please check-in the file and re-publish the report.");
                                    }));
                                }
                                else
                                {
                                    success = await PublishFile(path, fileName, list, webVersion);
                                }
                            }
                        }
                        else
                        {
                            success = await PublishFile(path, fileName, list, webVersion);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "PublishFileToLibrary", ex.Message);
            }
            return success;
        }

        /// <summary>
        /// Saves the local file into the list under fileName and, on success, records the result in
        /// the main window's notification center; it returns false when the local file is missing
        /// or any step throws.
        /// </summary>
        private async Task<bool> PublishFile(string path, string fileName, SPList list, int webVersion)
        {
            bool isSuccess = false;
            try
            {
                if (File.Exists(path))
                {
                    SPFile file = null;
                    // The server path joins the list's server-relative URL and the file name, for
                    // example "/sites/a/Reports" plus "/x.xlsx".
                    string fileServerUrl = list.OriginalServerRelativeUrl + "/" + fileName;
                    file = list.GetFastFile(fileName, fileServerUrl);
                    // The radio state can only be read on the UI thread, so the overwrite delete
                    // also runs inside that callback, before the upload.
                    await Dispatcher.BeginInvoke(new Action(delegate
                    {
                        if (rdOverWrite.IsChecked == true)
                        {
                            file.Delete();
                        }
                    }));
                    using (FileStream localStream = File.OpenRead(path))
                    {
                        // Webs whose major version is 12 use the four-argument SaveBinary
                        // overload; all other versions use the two-argument call with the same
                        // comment text.
                        if (webVersion == 12)
                        {
                            file.SaveBinary(localStream, "SPInsight published", false, true);
                        }
                        else
                        {
                            file.SaveBinary(localStream, "SPInsight published");
                        }
                    }

                    // isSuccess is set inside the awaited callback, so its value is in place
                    // before the method returns.
                    await Dispatcher.BeginInvoke(new Action(delegate
                    {
                        isSuccess = true;
                        exportPanel.Visibility = Visibility.Collapsed;
                        oviewTextChk.Visibility = Visibility.Visible;
                        oviewTextChk.Text = "Published Successfully.";
                        var home = Application.Current.MainWindow as Home;
                        // Removes the first "Publishing..." entry of the Publish type for this
                        // report and lowers the shared counter to match.
                        if ((home.NotificationCenter.Where<NotificationCenter>(a => ((a.ReportName == reportName) && (a.ReportStatus == "Publishing...")) && (a.NotificationType == NotificationType.Publish)).ToList<NotificationCenter>().Count > 0))
                        {
                            NotificationCenter temp = home.NotificationCenter.Where<NotificationCenter>(a => ((a.ReportName == reportName) && (a.ReportStatus == "Publishing...")) && (a.NotificationType == NotificationType.Publish)).FirstOrDefault<NotificationCenter>();
                            home.NotificationCenter.Remove(temp);
                            // Counts step down and then up: with 3 pending, removing the entry
                            // gives 2 and adding the success entry below brings it back to 3.
                            int c = home.NotifyCenterCount[0].TaskCount - 1;
                            if (home.ntCenterMenu != null && home.ntCenterMenu.Menu != null)
                            {
                                home.ntCenterMenu.Menu[2].TaskCount = c;
                            }
                            if (home.NotifyCenterCount.Count > 0)
                            {
                                home.NotifyCenterCount[0].TaskCount = c;
                                if (home.NotifyCenterCount[0].TaskCount > 0)
                                {
                                    home.NotifyCenterCount[0].Visible = Visibility.Visible;
                                }
                                else
                                {
                                    home.NotifyCenterCount[0].Visible = Visibility.Collapsed;
                                }
                            }
                        }
                        exportPanel.Visibility = Visibility.Collapsed;
                        // Adds a "Published Successfully" entry whose path is the typed library
                        // URL plus the file name.
                        NotificationCenter n = new NotificationCenter();
                        n.ReportName = reportName;
                        n.ReportStatus = "Published Successfully";
                        n.PublishPath = SPUrl.Text + "/" + fileName;
                        n.PublishPathVisibility = Visibility.Visible;
                        n.NotificationType = NotificationType.Publish;
                        n.CompletedOn = DateTime.Now.ToString();
                        n.ViewResultVisibility = Visibility.Hidden;
                        home.NotificationCenter.Add(n);
                        // The menu item at index 2 and NotifyCenterCount[0] carry the same
                        // counter, so both are raised together.
                        if (home.ntCenterMenu != null && home.ntCenterMenu.Menu != null)
                        { home.ntCenterMenu.Menu[2].TaskCount++; }
                        if ((home.NotifyCenterCount != null) && (home.NotifyCenterCount.Count > 0))
                        {
                            home.NotifyCenterCount[0].TaskCount = home.NotifyCenterCount[0].TaskCount + 1;
                            home.NotifyCenterCount[0].Visible = Visibility.Visible;
                        }
                    }));
                }
            }
            catch (Exception ex)
            {
                // Errors are logged under PublishFile, and the method returns false unless the
                // success callback had already run.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "PublishFile", ex.Message);
            }
            return isSuccess;
        }
    }
}
