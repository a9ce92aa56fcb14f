/*
 * Drives a WPF page for SharePoint audit settings: one URL or a list of URLs, the event types to
 * audit, trim options, retention days and a log location. Page load and the refresh button send a
 * URL and a user ID through CommonFunctions.SendMessage, and the auditUpdater handler writes
 * values from the LineChartCore event source back into the controls on the UI thread. Saving first
 * runs IsValidUrl on a pool thread, which connects through the agent's request manager and checks
 * the log path. Only on success are all the flags sent through the longer SendMessage overload.
 * The spWeb field keeps the last connected web between saves.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using System.Runtime.Remoting;
using System.Threading.Tasks;
using System.Net;
using Pelvera.SPInsight.Core.ProcessManagement;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for AuditSettings.xaml
    /// </summary>
    /// 

    public partial class AuditSettings : Page
    {
        #region members
        /// <summary>
        /// Created once per page in the constructor; only its LineChartCore is used here, as the
        /// source of audit updates.
        /// </summary>
        ChartCore chartcore;
        ChartCoreUpdateEventSource _eventSource;
        /// <summary>
        /// Read only in Save, which appends AuditSetting entries to its audit collection and
        /// persists after each one.
        /// </summary>
        ContextAuditSettings audit;
        /// <summary>
        /// Supplies the start URL (_url), the user name and the request managers used to connect
        /// and to look up user IDs.
        /// </summary>
        public ConnectAgent _agent;
        /// <summary>
        /// Holds the trimmed text of txturl from the most recent add click, whether or not that
        /// text was added.
        /// </summary>
        public string url = "";
        /// <summary>
        /// Set by the Ctrl+V preview handler and cleared by the next TextChanged of AuditLogDays,
        /// so only a paste-driven change is checked there.
        /// </summary>
        private bool IsVDown;
        /// <summary>
        /// Snapshot of AuditLogDays taken just before a paste, restored if the pasted result does
        /// not parse as an Int32.
        /// </summary>
        private string tempAuditText = "";
        List<AuditSettingsInfo> audits = new List<AuditSettingsInfo>();

        /// <summary>
        /// Assigned only in IsValidUrl, as an anonymous manager, when the agent's credentials carry
        /// an empty user name.
        /// </summary>
        internal HttpRequestManager requestManager;
        /// <summary>
        /// Last web connected during validation; reused while its Url equals the normalized log
        /// path, and replaced when the path changes.
        /// </summary>
        internal SPWeb spWeb;
        #endregion

        #region constructor
        /// <summary>
        /// Subscribes to auditUpdater on the chart core's LineChartCore so that settings raised
        /// through that source reach this page's controls.
        /// </summary>
        public AuditSettings(ConnectAgent agent)
        {
            InitializeComponent();
            _agent = agent;
            chartcore = new ChartCore();
            _eventSource = chartcore.LineChartCore;
            this._eventSource.auditUpdater += new AuditSettingsValueUpdater(_eventSource_auditUpdater);
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Runs its work through the application dispatcher so control access happens on the UI
        /// thread, whatever thread raises the event. Flags are compared to the exact string "True",
        /// so "true" or "1" leaves a box untouched, and a box that is already checked is never
        /// cleared here.
        /// </summary>
        public async void _eventSource_auditUpdater(object sender, AuditUpdateEventArgs e)
        {
            try
            {
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (e.CheckSearch != null && e.CheckSearch == "True")
                    {
                        chkSearch.IsChecked = true;
                    }
                    if (e.CheckCopy != null && e.CheckCopy == "True")
                    {

                        chkCopy.IsChecked = true;
                    }
                    if (e.CheckDelete != null && e.CheckDelete == "True")
                    {

                        chkDelete.IsChecked = true;
                    }
                    if (e.CheckPermission != null && e.CheckPermission == "True")
                    {

                        chkPermissions.IsChecked = true;
                    }
                    if (e.CheckEditContent != null && e.CheckEditContent == "True")
                    {
                        chkEditContent.IsChecked = true;
                    }
                    if (e.CheckEdit != null && e.CheckEdit == "True")
                    {

                        chkEdit.IsChecked = true;
                    }
                    if (e.CheckView != null && e.CheckView == "True")
                    {
                        chkView.IsChecked = true;
                    }
                    if (e.CheckCheckIn != null && e.CheckCheckIn == "True")
                    {

                        chkCheckInOut.IsChecked = true;
                    }
                    // A null AuditLogTrim leaves both radios as they are; any non-null value other
                    // than "True" selects no-trim.
                    if (e.AuditLogTrim != null)
                    {
                        if (e.AuditLogTrim == "True")
                        {

                            rdTrim.IsChecked = true;
                        }
                        else
                        {
                            rdNoTrim.IsChecked = true;
                        }
                    }
                    // Days and path are written only when both values arrive; the path also goes
                    // into Tag, which IsValidUrl compares against the text to decide whether to
                    // skip the list-type lookup.
                    if (e.AuditLogLocation != null && e.AuditLogRetention != null)
                    {
                        AuditLogDays.Text = e.AuditLogRetention;
                        AuditLogPath.Text = e.AuditLogLocation;
                        AuditLogPath.Tag = e.AuditLogLocation; //UrlTagForBrowse 

                    }


                    // The message box appears only on request; success or failure is judged by
                    // AuditStatusType, and the URL in the text is whatever txturl holds now, not a
                    // value carried by the event.
                    if (e.IsMessageNeeded == true)
                    {
                        try
                        {
                            Home _home = (Home)System.Windows.Application.Current.MainWindow;

                            ReportMessageBox reportBox = new ReportMessageBox();
                            if (e.AuditStatusType == AuditUpdateType.Success)
                            {
                                reportBox.message.Text = "Audit Settings updated in SharePoint Server '" + txturl.Text + "'";
                            }
                            else
                            {
                                reportBox.message.Text = "Audit Settings could not be updated in SharePoint Server '" + txturl.Text + "' may be due to insufficient permission.";
                            }
                            reportBox.Owner = _home;
                            reportBox.Activate();
                            reportBox.ShowDialog();

                        }
                        catch(Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "Button_Click", ex.Message);
                            
                        }
                    }



                }));
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "EventSource_auditUpdater", ex.Message);
                
            }
        }


        /// <summary>
        /// Adds the trimmed URL to AuditList unless an identical entry exists; unlike
        /// AddButton_Click, it neither skips empty text nor clears the box afterwards.
        /// </summary>
        private void AuditAdd_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                url = txturl.Text.Trim();
                if (IsAuditUrlPresent(url) == false)
                {
                    AuditList.Items.Add(url);
                   
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AuditAdd_Click", ex.Message);
                
            }
        }
        private bool IsAuditUrlPresent(string url)
        {
            bool flag = false;

            try
            {
                foreach (var item in AuditList.Items)
                {
                    if (((string)item) == url)
                    {
                        flag = true;
                        break;
                    }
                    else
                    {
                        flag = false;
                    }
                }

            }
            catch (Exception ex)
            {

                flag = false;
            }

            return flag;
        }
        /// <summary>
        /// Splits a comma-separated value and records each part as its own AuditSetting, calling
        /// audit.Save after every add rather than once at the end. Parts are not trimmed, so "a, b"
        /// stores " b" with its leading space. A value without a comma becomes a single entry. Any
        /// exception is logged and stops the remaining parts.
        /// </summary>
        private void Save(string newUrl)
        {
                try
                {
                    if (newUrl.Contains(","))
                    {
                        string[] multipleUrls = newUrl.Split(',');
                        foreach (string str in multipleUrls)
                        {
                            newUrl = str;
                            
                            Pelvera.SPInsight.Core.Models.ContextAuditSettings.AuditSetting a = new Pelvera.SPInsight.Core.Models.ContextAuditSettings.AuditSetting();
                            a.Url = newUrl;
                            audit.audit.Add(a);
                            audit.Save();

                            
                        }
                    }
                    else
                    {
                        Pelvera.SPInsight.Core.Models.ContextAuditSettings.AuditSetting a = new Pelvera.SPInsight.Core.Models.ContextAuditSettings.AuditSetting();
                        a.Url = newUrl;
                        audit.audit.Add(a);
                        audit.Save();
                        
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "Save", ex.Message);
                }
        }

        /// <summary>
        /// Validates the audit log location typed in AuditLogPath. It reads the controls through
        /// the dispatcher because SaveButton_Click calls it via Task.Run. It then normalizes the
        /// path, connects to compare site roots, and rejects a path equal to the web's own URL.
        /// Last, it checks the remote object type, unless the path equals the browse tag. Each
        /// rejection shows the same document-library message.
        /// </summary>
        private async Task<bool> IsValidUrl()
        {
            bool result = true;

            try
            {
                Home _home = null;

                System.Net.NetworkCredential credentials = null;
                System.Net.NetworkCredential spcredentials = null;
                string user = "";
                string tempUrl = "";


                string UrlTagForBrowse = "";

                // The control values are copied into locals on the UI thread, and only these
                // locals are read afterwards on the pool thread.
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    _home = (Home)System.Windows.Application.Current.MainWindow;
                    tempUrl = AuditLogPath.Text.Trim();
                    if (AuditLogPath.Tag != null)
                    {
                        UrlTagForBrowse = System.Convert.ToString(AuditLogPath.Tag);
                    }
                }));

                if (tempUrl.EndsWith("%"))
                    tempUrl = Uri.UnescapeDataString(tempUrl);

                if (tempUrl.EndsWith("/"))
                    tempUrl = tempUrl.TrimEnd(new Char[] { '/' });

                tempUrl = System.Web.HttpUtility.UrlDecode(tempUrl);
                try
                {
                    string errorMessage = "";
                    // This first connection only supplies a baseline TopSiteUrl; the error text it
                    // reports is not inspected.
                    SPWeb web = _agent.requestManger.Connect(tempUrl, out errorMessage, null);
                    var oldWebSiteUrl = web.TopSiteUrl;
                    spcredentials = (System.Net.NetworkCredential)_agent.requestManger.Credentials;
                    // The cast requires Credentials to be a NetworkCredential; anything else
                    // throws, which lands in the catch below and rejects the path. An empty user
                    // name is treated as anonymous access.
                    if (spcredentials.UserName == "")
                    {
                        requestManager = new HttpRequestManager(credentials, RequestParityProvider.GetRequestParity(), SPAuthenticationMode.Anonymous);
                    }

                    // The cached web is reused only while its Url matches the normalized path
                    // exactly; otherwise a fresh connection replaces it.
                    if (spWeb == null)
                    {
                        spWeb = _agent.requestManger.Connect(tempUrl, out user, null);
                    }
                    else
                    {
                        if (tempUrl != spWeb.Url)
                        {
                            spWeb = _agent.requestManger.Connect(tempUrl, out user, null);
                        }
                    }

                    // A TopSiteUrl on spWeb that differs from the baseline connection rejects the
                    // path.
                    if (spWeb.TopSiteUrl != oldWebSiteUrl)
                    {
                        /*
                            DockitSPMgr works against only SharePoint document library. 
                            When user provides URL other than DockitSPMgr allowed URL, 
                            then DockitSPMgr may not be able to display data output. To handle such situations, a validation message is shown.
                        */
                        result = false;

                        // Awaited, so the modal box is closed before the method goes on to return
                        // false.
                        await this.Dispatcher.BeginInvoke(new Func<bool>(() =>
                        {
                            ReportMessageBox reportBox = new ReportMessageBox();
                            reportBox.message.Text = "Please ensure that the given URL is SharePoint document library.";
                            reportBox.Owner = _home;
                            reportBox.Activate();
                            reportBox.ShowDialog();
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "IsValidUrl", spWeb.TopSiteUrl, oldWebSiteUrl);
                            result = false;
                            return result;
                        }));
                    }

                }
                catch (System.Exception ex)
                {
                    result = false;

                    // Any failure while connecting lands here. Result is set to false before the
                    // check below, and the message is queued without awaiting, so the method can
                    // return while the box is still open.
                    this.Dispatcher.BeginInvoke(new Func<bool>(() =>
                    {
                        ReportMessageBox reportBox = new ReportMessageBox();
                        reportBox.message.Text = "Please ensure that the given URL is SharePoint document library.";
                        reportBox.Owner = _home;
                        reportBox.Activate();
                        reportBox.ShowDialog();


                        result = true;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "IsValidUrl", ex.Message);
                        return false;
                    }));
                }

                if (!result)
                {
                    return false;
                }

                // If Connect returned a web whose Url is the path itself, the path names a web
                // rather than something inside it, and it is rejected.
                if (tempUrl == spWeb.Url)
                {
                    await this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        ReportMessageBox reportBox = new ReportMessageBox();
                        reportBox.message.Text = "Please ensure that the given URL is SharePoint document library.";
                        reportBox.Owner = _home;
                        reportBox.Activate();
                        reportBox.ShowDialog();
                    }));
                    result = true;
                    return false;
                }

                // The type lookup runs when no tag is set or the text was edited away from the
                // tag. A path whose text still equals its tag skips the lookup and keeps result
                // true.
                if (UrlTagForBrowse == "" || UrlTagForBrowse != tempUrl)
                {

                    RemoteObjectType _remoteObjectType = RemoteObjectType.Invalid;
                    Object remoteObject = spWeb.GetRemoteObject(tempUrl, out _remoteObjectType);

                    switch (_remoteObjectType)
                    {
                        case RemoteObjectType.List:
                            /*
                                DockitSPMgr works against only SharePoint document library. 
                                This means that target list should be only Document Library. 
                                When user provides URL other than DockitSPMgr allowed URL, then DockitSPMgr may 
                                not be able to display data output. To handle such situations, a validation message is shown. 
                            */
                            SPList list = (SPList)remoteObject;
                            // Only a list with BaseType 1 is accepted; any other list, and any
                            // object that is not a list (the default branch), shows the message
                            // and fails.
                            if (list.BaseType == 1)
                            {
                                result = true;
                            }
                            else
                            {
                                await this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    ReportMessageBox reportBox = new ReportMessageBox();
                                    reportBox.message.Text = "Please ensure that the given URL is SharePoint document library.";
                                    reportBox.Owner = _home;
                                    reportBox.Activate();
                                    reportBox.ShowDialog();
                                }));
                                result = false;
                            }

                            break;
                        default:
                            {
                                await this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    ReportMessageBox reportBox = new ReportMessageBox();
                                    reportBox.message.Text = "Please ensure that the given URL is SharePoint document library.";
                                    reportBox.Owner = _home;
                                    reportBox.Activate();
                                    reportBox.ShowDialog();
                                }));
                                result = false;
                            }
                            break;
                    }

                }
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Publish", "IsValidURL", ex.Message);
            }

            return result;
        }
        /// <summary>
        /// Removes the selected entry. When the list becomes empty, the form returns to its
        /// defaults: manage-audit on, every event box and multiple-URL mode off, and no-trim
        /// selected.
        /// </summary>
        private void RemoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (AuditList.Items.Count > 0)
                {
                    AuditList.Items.Remove(AuditList.SelectedItem);
                }

                if (AuditList.Items.Count == 0)
                {
                    radioManageAudit.IsChecked = true;
                    chkMultipleUrls.IsChecked = false;
                    chkView.IsChecked = false;
                    chkEdit.IsChecked = false;
                    chkEditContent.IsChecked = false;
                    chkCheckInOut.IsChecked = false;
                    chkCopy.IsChecked = false;
                    chkDelete.IsChecked = false;
                    chkPermissions.IsChecked = false;
                    chkSearch.IsChecked = false;
                    rdNoTrim.IsChecked = true;

                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "RemoveButton_Click", ex.Message);
                
            }
            return;
        }
        private void RefreshButton_Click(object sender, RoutedEventArgs e)
        {
            // Looks up the user's ID through the agent's HttpRequestManager before sending.
            // LoadAuditSettings instead sends _agent.user as it is.
            SPWeb requestManager = _agent.HttpRequestManager;
            string temp = "";
            string user = _agent.user;
            string tempUserId = requestManager.QueryUserID(user, UserIDQueryType.SPWebUsers, out temp);
            try
            {

                if (string.IsNullOrEmpty(txturl.Text) == false)
                {
                    CommonFunctions common = new CommonFunctions();
                    common.SendMessage(txturl.Text, tempUserId);

                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "RefreshButton_Click", ex.Message);
                
            }
        }
        #endregion

        #region functions
        /// <summary>
        /// Sends the request for the agent's start URL on a pool thread, passing the user name
        /// itself as the ID. The task is not awaited, so page loading continues at once.
        /// </summary>
        private void LoadAuditSettings()
        {
            try
            {
                System.Threading.Tasks.Task.Run(() =>
                {
                    string tempUserId = _agent.user.ToString();

                    string auditSettingsUrl = _agent._url;
                    if (string.IsNullOrEmpty(auditSettingsUrl) == false)
                    {
                        CommonFunctions common = new CommonFunctions();
                        common.SendMessage(auditSettingsUrl, tempUserId);
                    }
                });
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "LoadAuditSettings", ex.Message);
                
            }
        }
        #endregion

        #region events
        /// <summary>
        /// Fills the URL box from the agent first, so the box and the request sent by
        /// LoadAuditSettings start from the same URL.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            txturl.Text = _agent._url;
            LoadAuditSettings();


        }
        private void url_TextChanged(object sender, TextChangedEventArgs e)
        {
        }
        private void txturl_KeyDown(object sender, KeyEventArgs e)
        {
        }

        /// <summary>
        /// Opens the browse dialog modally, owned by the main window, with this page and
        /// BrowseForAuditSettings as the mode.
        /// </summary>
        private void AuditLogButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home _home = (Home)System.Windows.Application.Current.MainWindow;

                BrowseDialogForPublish oBrowseDialog = new BrowseDialogForPublish(this, BrowseType.BrowseForAuditSettings);
                oBrowseDialog.Owner = _home;
                oBrowseDialog.Activate();
                oBrowseDialog.ShowDialog();
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AuditLogButton_Click", ex.Message);
                
            }
        }

        /// <summary>
        /// True only when the whole text parses as an Int32: "120" passes, while "12a", "" and
        /// "3000000000" (which overflows) fail.
        /// </summary>
        bool CheckNumeric(string val)
        {
            try
            {
                int II;
                if (!Int32.TryParse(val, out II))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// PreviewTextInput filters typed characters, but a paste arrives as a text change instead.
        /// So Ctrl+V snapshots the current text and raises IsVDown for the TextChanged handler to
        /// check.
        /// </summary>
        private void AuditLogDays_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.V && Keyboard.Modifiers == ModifierKeys.Control)
                {
                    tempAuditText = AuditLogDays.Text;

                    IsVDown = true;

                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AuditLogDays_PreviewKeyDown", ex.Message);
            }
        }
        private void AuditListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        { }
        #endregion

        #region Events

        #region PreviewTextInput
        /// <summary>
        /// Swallows any typed text that contains a non-digit by setting Handled: "7" gets through,
        /// while "a" or "-" is blocked.
        /// </summary>
        private void AuditLogDays_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                e.Handled = new Regex("[^0-9]+").IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AuditLogDays_PreviewTextInput", ex.Message);
            }
        }
        #endregion
        #region TextChanged
        /// <summary>
        /// After a Ctrl+V, the new text is checked once. For example, "30" plus a pasted "ab" gives
        /// "30ab", which fails CheckNumeric and is replaced by the snapshot "30". The flag is
        /// cleared either way, so later changes are not checked.
        /// </summary>
        private void AuditLogDays_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                if (IsVDown)
                {

                    if (CheckNumeric(AuditLogDays.Text) == false)
                    {
                        AuditLogDays.Text = tempAuditText;
                        e.Handled = true;

                    }
                    IsVDown = false;


                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AuditLogDays_TextChanged", ex.Message);
            }
        }
        #endregion

        #endregion



       
        /// <summary>
        /// Adds the trimmed URL if it is non-empty and not already listed, then clears the box in
        /// every case, including a duplicate.
        /// </summary>
        private void AddButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {

                url = txturl.Text.Trim();
                if (string.IsNullOrEmpty(url) == false && IsAuditUrlPresent(url) == false)
                {
                    AuditList.Items.Add(url);
                }
                txturl.Text = "";
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSettings", "AddButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// Collects each checkbox and radio into a flag, parses the retention days, validates the
        /// log path off the UI thread, and sends everything only when validation succeeds.
        /// IsChecked is nullable and compared to true, so an indeterminate box counts as unchecked.
        /// </summary>
        private async void SaveButton_Click(object sender, RoutedEventArgs e)
        {
                bool auditType_Manage = false;
                bool auditType_View = false;
                bool auditType_Edit = false;
                bool auditType_EditContent = false;
                bool auditType_CheckInOut = false;
                bool auditType_Copy = false;
                bool auditType_Delete = false;
                bool auditType_Permissions = false;
                bool auditType_Search = false;
                bool auditOptForTrim = false;
                int trimDays;
                string urlToBeAudited;
                string auditUrlLoc;

                CommonFunctions common = new CommonFunctions();

                if (radioManageAudit.IsChecked == true)
                {
                    auditType_Manage = true;
                }
                if (chkView.IsChecked == true)
                {
                    auditType_View = true;
                }
                if (chkEdit.IsChecked == true)
                {
                    auditType_Edit = true;
                }
                if (chkEditContent.IsChecked == true)
                {
                    auditType_EditContent = true;
                }
                if (chkCheckInOut.IsChecked == true)
                {
                    auditType_CheckInOut = true;
                }
                if (chkCopy.IsChecked == true)
                {
                    auditType_Copy = true;
                }
                if (chkDelete.IsChecked == true)
                {
                    auditType_Delete = true;
                }
                if (chkPermissions.IsChecked == true)
                {
                    auditType_Permissions = true;
                }
                if (chkSearch.IsChecked == true)
                {
                    auditType_Search = true;
                }
                if (rdTrim.IsChecked == true)
                {
                    auditOptForTrim = true;
                }


                // Empty days text sends 0, and the days are collected whether or not rdTrim is
                // checked. Text that Convert.ToInt32 rejects, such as "99999999999", which
                // overflows, shows a message, clears and focuses the box, and ends the save before
                // validation.
                trimDays = 0;

                if (!string.IsNullOrEmpty(AuditLogDays.Text.Trim()))
                {
                    try
                    {
                        trimDays = Convert.ToInt32(AuditLogDays.Text.Trim());

                    }
                    catch
                    {
                        Home _home = (Home)System.Windows.Application.Current.MainWindow;
                        ReportMessageBox reportBox = new ReportMessageBox();
                        reportBox.message.Text = "Please enter a valid number.";
                        reportBox.Owner = _home;
                        reportBox.Activate();
                        reportBox.ShowDialog();
                        AuditLogDays.Text = "";
                        AuditLogDays.Focus();
                        return;
                    }
                }

                bool result = false;
                // IsValidUrl runs on a pool thread, so every read of a control and every message
                // box inside it goes through the Dispatcher.
                await System.Threading.Tasks.Task.Run(async () =>
                {
                    result = await IsValidUrl();
                }); 

            
                if(result == true)
                {
                    auditUrlLoc = AuditLogPath.Text.Trim();
                    urlToBeAudited = "";
                    // The user name itself is sent as the ID here, as in LoadAuditSettings.
                    string tempUserId = _agent.user.ToString();

                    // Single mode sends txturl's text as it is, untrimmed, and ignores AuditList;
                    // multiple mode joins every list entry instead.
                    if (chkMultipleUrls.IsChecked != true)
                    {

                        urlToBeAudited = txturl.Text;
                        // Flags are passed by position, and this order (check-in/out before copy,
                        // edit-content after delete, search before permissions) has to match the
                        // overload's parameters. Since all of them are bool, a swap still compiles
                        // and sends the wrong setting.
                        common.SendMessage(urlToBeAudited, auditType_Manage, auditType_View, auditType_Edit, auditType_CheckInOut,
                            auditType_Copy, auditType_Delete, auditType_EditContent, auditType_Search, auditType_Permissions, auditOptForTrim, trimDays, auditUrlLoc, tempUserId);
                    }
                    else
                    {
                        foreach (object item in AuditList.Items)
                        {
                            urlToBeAudited = urlToBeAudited + (string)item + ",";

                        }
                        urlToBeAudited = urlToBeAudited.Trim(',');
                        // Uses the same positional flag order as the single-URL call above.
                        common.SendMessage(urlToBeAudited, auditType_Manage, auditType_View, auditType_Edit, auditType_CheckInOut,
                            auditType_Copy, auditType_Delete, auditType_EditContent, auditType_Search, auditType_Permissions, auditOptForTrim, trimDays, auditUrlLoc, tempUserId);

                    }
                }
        }

    }
}
