/*
 * Code-behind for a WPF page that lists SharePoint agents and favourite farms, pages those lists,
 * and starts connect, remove, settings and re-provision actions for the row a button sits in. Row
 * buttons find their item through the button's TemplatedParent, a ContentPresenter whose Content
 * is the row's ContextInfo or AgentViewModel. Paging works through collection-view Filter handlers
 * that read shared index and page-size fields, so a view refresh after an index change swaps the
 * rows shown. Re-provisioning runs from reProvision_Click, which checks this machine and the
 * parent machine before calling ReprovisionAgent. Much of the state is shared through
 * TaskManagerBase statics and the _welcomepage object. The page also has routines that delete
 * schedule tasks, the task database and the local settings folders.
 */
using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Xml.Linq;
using Pelvera.SharePoint;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Utilities;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using EF = Pelvera.SPInsight.EntityFramework;
using ScheduleTask = Pelvera.Windows.Application.Schedule.ScheduleTaskSettings;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Handles all operations in Farm Selection and farm user interface.
    /// Load/Remove/Reprovision farms
    /// Selection of farm from favorite farm list/Webs that are currently open in all farms
    /// </summary>
    public partial class SelectAgent : Page, IDisposable
    {
        /// <summary>
        /// Computes Webpages from WebTotalRecords and FavouriteWebRecordPerPage and refreshes the
        /// page labels and buttons. It reads WebPageIndex but never changes it, so callers set the
        /// index and the record count before calling. FavouriteWebRecordPerPage must not be zero,
        /// because the division and the modulo below would then throw DivideByZeroException.
        /// </summary>
        internal void LoadFavouriteFarmPager()
        {
            // Rounds the page count up. For example, 25 records at 10 per page gives 2 full pages
            // plus a remainder of 5, so Webpages becomes 3. With no records Webpages stays 0.
            Webpages = WebTotalRecords / FavouriteWebRecordPerPage;
            if ((WebTotalRecords % FavouriteWebRecordPerPage) != 0)
            {
                Webpages++;
            }
            // WebPageIndex counts pages from zero, so one is added to show page numbers starting at 1.
            lblWebApplicationPageNumber.Content = WebPageIndex + 1;
            lblWebApplicationPageCount.Content = Webpages;

            // The paging controls appear only when there are more records than fit on one page. A
            // count exactly equal to the page size shows no controls. btnPreviousWebApplicationPage stays collapsed in both
            // branches.
            if (WebTotalRecords > FavouriteWebRecordPerPage)
            {
                btnNextWebApplicationPage.Visibility = Visibility.Visible;
                btnPreviousWebApplicationPage.Visibility = Visibility.Collapsed;
                webApplicationPagingPanel.Visibility = Visibility.Visible;
            }
            else
            {
                btnNextWebApplicationPage.Visibility = Visibility.Collapsed;
                btnPreviousWebApplicationPage.Visibility = Visibility.Collapsed;
                webApplicationPagingPanel.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Moves the site collection list forward one page. It shares PageIndex and pages with
        /// View_Filter and SiteCollectionPrevious_Click. With pages = 3, successive clicks move
        /// PageIndex from 0 to 1 to 2, and later clicks leave it at 2.
        /// </summary>
        private void SitecollectionNextClick(object sender, RoutedEventArgs e)
        {
            // PageIndex is a zero-based page index, so the last valid page is pages - 1. Clicking past
            // the last page changes nothing.
            if (PageIndex < pages - 1)
            {
                PageIndex++;
                // Refreshing the view runs View_Filter again against the new PageIndex, which swaps in
                // the rows for the new page.
                agrListView.View.Refresh();
                // The labels are rewritten only when the index actually moved, so they always
                // match the page the filter is showing.
                lbl_PageNumber.Content = PageIndex + 1;
                lbl_TotalPages.Content = pages;
            }
            // After any Next click btn_PreviousPage is shown, even when the index did not move.
            if (btn_PreviousPage.IsVisible != true)
            {
                btn_PreviousPage.Visibility = Visibility.Visible;            
            }
            
        }

        /// <summary>
        /// Filter handler of a CollectionViewSource whose items are ContextInfo objects. It is
        /// called once for each item whenever the view refreshes, and it reads
        /// FavouriteRecordPerPage and PageIndex, so both must hold their new values before Refresh
        /// is called.
        /// </summary>
        private void View_Filter(object sender, FilterEventArgs e)
        {
            try
            {
                // The item's position in cInfo decides which page it belongs to. An item not found
                // in cInfo gets -1 and is always filtered out.
                int index = cInfo.IndexOf((ContextInfo)e.Item);
                // Keeps only the items on the current page. With 10 per page and PageIndex = 2, indices
                // 20 through 29 are accepted.
                if (index >= (FavouriteRecordPerPage * PageIndex) && index < (FavouriteRecordPerPage * (PageIndex + 1)))
                {
                    e.Accepted = true;
                }
                else
                {
                    e.Accepted = false;
                }
                
            }
            catch (Exception ex)
            {
                // If the cast or the lookup throws, the error is logged and e.Accepted is not set
                // here, so the item keeps whatever Accepted value the event arrived with.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "view_Filter", ex.Message);
            }
        }

        /// <summary>
        /// Filter handler for the web application list. An item that is not in _webApplicationModel
        /// gets index -1 and is rejected, because -1 is below every page's lower bound.
        /// </summary>
        private void WebView_Filter(object sender, FilterEventArgs e)
        {
            try
            {
                // Same paging rule as View_Filter, but it uses the web application list,
                // FavouriteWebRecordPerPage and WebPageIndex. With 5 per page and WebPageIndex = 1, indices 5
                // through 9 are shown.
                int index = _webApplicationModel.IndexOf((WebApplicationModel)e.Item);
                if (index >= (FavouriteWebRecordPerPage * WebPageIndex) && index < (FavouriteWebRecordPerPage * (WebPageIndex + 1)))
                {
                    e.Accepted = true;
                }
                else
                {
                    e.Accepted = false;
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "WebView_Filter", ex.Message);
            }
        }

        /// <summary>
        /// Only the Enter key reacts. The selection is cast with as, so an empty selection, or one
        /// that is not a ContextInfo, reaches the ConnectAgent constructor as null. No try block
        /// surrounds this handler.
        /// </summary>
        private void agentListBox1_KeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key == Key.Return))
            {
                ContextInfo win = favouriteSiteCollectionList.SelectedItem as ContextInfo;
                // The new ConnectAgent replaces whatever object _welcomepage.farmProperty held
                // before, in NormalMode, for the selected favourite farm.
                _welcomepage.farmProperty = new ConnectAgent(_welcomepage, ApplicationMode.NormalMode, win);
            }
        }

        private void LocalMachineClick(object sender, RoutedEventArgs e)
        {
        }
        /// <summary>
        /// This method is used to show popup control window while close/shutdown the application
        /// </summary>
        /// <param name="message"></param>
        /// <param name="height"></param>
        /// <returns></returns>
        public MessageBoxResult CloseAction(string message, double height)
        {
            MessageBoxResult result = MessageBoxResult.None;
            ConfirmClose shutdownAction = new ConfirmClose();
            shutdownAction.Height = height;
            // The width is fixed and the caller picks the height to fit the message;
            // ProvisionDetails_Click passes 130.
            shutdownAction.Width = 320;
            shutdownAction.ErrorMessage.Text = message;
            // Setting the owner to ownerWindow's window handle keeps the confirmation dialog tied to that
            // window. This handle-based owner is used in place of the WPF Owner property.
            System.Windows.Interop.WindowInteropHelper windowInteropHelper = 
                new System.Windows.Interop.WindowInteropHelper(shutdownAction) { Owner = new System.Windows.Interop.WindowInteropHelper(ownerWindow).Handle };
            shutdownAction.ShowDialog();
            // ShowDialog blocks until the dialog closes, so Result is read only after the user has
            // answered. If the dialog sets no Result, the caller receives the None the variable
            // started with.
            result = shutdownAction.Result;
            return result;
        }
        /// <summary>
        /// Refreshes the agent list
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">event args</param>
        /// 
        private void RefreshClick(object sender, RoutedEventArgs e)
        {       
            // The Wait cursor is set on the UI thread. The work below runs on a thread-pool thread
            // through Task.Run, and the handler does not wait for it, so the Arrow reset at the
            // end of the handler runs right after the task is queued rather than after the work
            // ends.
            this.Cursor = Cursors.Wait;
            Task.Run(async () =>
            {
                WMIOperationResult operationResult = null;
                bool isCloudAvailable = true;
                // A non-null result takes the cloud path; a null result takes the local machine
                // path in the else branch.
                operationResult = await ManageProcess.CheckCloudAvailability();
                if (operationResult != null)
                {
                    // The result is stored as text in the static TaskManagerBase.CloudIp, where
                    // other code that reads TaskManagerBase sees it.
                    TaskManagerBase.CloudIp = operationResult.Result.ToString();
                    //Remove On Premises
                    try
                    {
                        // A removal that reports IsOperationSuccess = false and one that throws
                        // are both only logged, and the refresh carries on in either case.
                        operationResult = await ManageProcess.RemoveOnPremisesSource();
                        if (!operationResult.IsOperationSuccess)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "Refresh_Click", operationResult.ExceptionMessageBody);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "Refresh_Click", ex.Message);
                    }
                }
                else
                {
                    // Adding Local Machine
                    string MachineDisplayName = TaskManagerBase.NETBIOSDOMAIN;
                    // The display name starts as NETBIOSDOMAIN. As soon as the localhost lookup
                    // succeeds it becomes Environment.MachineName, whatever address list comes
                    // back, so the NETBIOSDOMAIN value survives only when GetHostEntry throws.
                    try
                    {
                        IPHostEntry localMachine = Dns.GetHostEntry("localhost");
                        MachineDisplayName = Environment.MachineName; 
                        if (localMachine.AddressList.Any())
                        {
                            IPAddress localcomputer = localMachine.AddressList[0];
                            if (localcomputer != null)
                            {
                                MachineDisplayName = Environment.MachineName; // this is done to make newly created on-premise work anyway
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        //If check for local machine cannot be done, then associate as NETBIOSDOMAIN name
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "Refresh_Click_ForLocalMachine", ex.Message);
                    }
                    // Builds the machine file path from the display name. For example, a display
                    // name of HOST01 gives MachineConfigFolderPath followed by \HOST01.xml.
                    string localMachineInfoPath = TaskManagerBase.MachineConfigFolderPath + "\\" + MachineDisplayName + ".xml";
                    // An existing machine file is never overwritten; it is serialized only the
                    // first time the path is missing.
                    if (System.IO.File.Exists(localMachineInfoPath) == false)
                    {
                        ModelXmlOperations.SerializeMachineInfo(MachineDisplayName, localMachineInfoPath);
                    }
                }
                this.Cursor = Cursors.Arrow;
            });
    
            this.Cursor = Cursors.Arrow;          
        }

        /// <summary>
        /// Opens the registration dialog modally without setting an owner, unlike Home_Click.
        /// Errors raised while creating or showing the dialog are logged.
        /// </summary>
        private void AddAgent_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Dialogs.RegisterAgent registerAgent = new Dialogs.RegisterAgent(this);
                registerAgent.ShowDialog();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "AddAgentClick", ex.Message);
            }
        }

        /// <summary>
        /// After the user confirms with Yes, CheckForSharepointServerExists is called first for
        /// this machine and then for TaskManagerBase.ParentMachineID. If both return 1,
        /// ReprovisionAgent runs. A 0 at either step rewrites AppStartupUri and restarts the
        /// application. Any other value logs a missing-data entry. Answering No does nothing.
        /// </summary>
        private async void reProvision_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (MessageBox.Show("Are you sure that you want to perform re-provisioning ?", "Re-provision", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    // NETBIOSDOMAIN is set from this lookup before anything else runs, because
                    // ReprovisionAgent uses it as the agent name and in its failure message. A
                    // null machine throws here, and the outer catch only logs that.
                    EF.Models.Machine machine = ManageProcess.GetMachineInfo();
                    EF.Models.Machine machinesetting = ManageProcess.GetNetBios(machine.MachineName);
                        TaskManagerBase.NETBIOSDOMAIN = machinesetting.MachineName;
                        int operationSuccess = 0;
                        operationSuccess = ManageProcess.CheckForSharepointServerExists(machine.MachineId);
                        if (operationSuccess == 1)
                        {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("runReprovisionmultiserverThreadSelectAgent", "ReprovisionMethod", "server checked" + operationSuccess);
                            try
                            {
                                // The second check uses the parent machine's ID from
                                // TaskManagerBase, not the local machine ID checked just above.
                                operationSuccess = ManageProcess.CheckForSharepointServerExists(TaskManagerBase.ParentMachineID);

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh", "second checked" + operationSuccess);

                            if (operationSuccess == 1)
                                {
                                    ReprovisionAgent();
                                }
                                else if (operationSuccess == 0)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh", "second" + operationSuccess);

                                    /// Restart Midtier with specified URL
                                    ApplicationFileOperation.UpdateAppConfigValue("AppStartupUri", "SPMgrMgmtConsole;component/App.xaml");
                                    // The startup URI is written before Restart, so it is already
                                    // in place when the new instance launches. Shutdown then ends
                                    // the current WPF application.
                                    System.Windows.Forms.Application.Restart();
                                    System.Windows.Application.Current.Shutdown();
                                }
                                else
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh", "second" + operationSuccess);

                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReProvision_Click", " Provisioing Problem Data Missing");
                                    ExceptionManager.WriteToExceptionLog("DATA_MISSING", "Provisioning");
                                }

                            }
                            catch (Exception ex)
                            {
                                // An error from the second check, or from the start of
                                // ReprovisionAgent, is written both to the error log and to the
                                // exception log.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "reProvision_Click", ex.Message);
                                ExceptionManager.WriteToExceptionLog(ex, "Re-provisioning (reProvision_Click)");
                            }
                        }
                        else if (operationSuccess == 0)
                        {
                            // Same restart path as when the parent check returns 0, taken here
                            // when this machine itself returns 0.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh", "first" + operationSuccess);
                        /// Restart Midtier with specified URL
                       
                        ApplicationFileOperation.UpdateAppConfigValue("AppStartupUri", "SPMgrMgmtConsole;component/App.xaml");
                            System.Windows.Forms.Application.Restart();
                            System.Windows.Application.Current.Shutdown();
                        }
                        else
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh", "first" + operationSuccess);

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReProvision_Click", " Provisioing Problem Data Missing");                        
                        ExceptionManager.WriteToExceptionLog("DATA_MISSING", "Provisioning");
                        }

                }

            }
            catch (Exception ex)
            {
                // Any error before or outside the inner try, such as a failed machine lookup, ends
                // up here and is logged only by its message.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("machine", "refrsh11", "" + ex.Message);
            }
        }
        /// <summary>
        /// Re-provision the selected agent
        /// </summary>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic", Justification = "The method acts on instance only."), SuppressMessage("Microsoft.Usage", "CA2200:RethrowToPreserveStackDetails", Justification = "The rethrow happens somewhere else.")]
        public async void ReprovisionAgent()
        {
            ///Commonly Used Variables
            MessageBoxResult messageBoxResult = MessageBoxResult.None;
            // These locals are captured by the local functions and lambdas below.
            // storedContextInfoList is filled only on the success path of the provisioning chain.
            AgentViewModel agentView = new AgentViewModel();
            ManagedObjectOperation manageMethod = new ManagedObjectOperation();
            WMIOperationResult operationResult = new WMIOperationResult();
            List<ContextInfo> storedContextInfoList = null;

            try
            {
                /// Local Method For Provisioning Single Agent
                void AddAgentObject(ContextInfo contextInfo)
                {
                    // Installs the job executable for one agent. It copies DockitSPMgrJob.exe from
                    // the application's common folder into ConfigFolderPath and applies
                    // EnableSharepointAdmin.reg with admin credentials. When ConfigFolderPath does
                    // not exist, nothing is copied and only a log entry is written.
                    bool IsSqlDetailsAvailable = false;
                    String sqlAdmin = TaskManagerBase.SQLADMIN;
                    String sqlAdminPwd = TaskManagerBase.SQLADMINKEY;
                    if (System.IO.Directory.Exists(TaskManagerBase.ConfigFolderPath))
                    {
                        if (IsSqlDetailsAvailable)
                        {
                            if (TaskManagerBase.SQLADMIN != null && TaskManagerBase.SQLADMIN!="")
                            {
                                System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory + "\\common\\DockitSPMgrJob.exe", TaskManagerBase.ConfigFolderPath + "\\DockitSPMgrJob.exe", true);
                                ApplicationFileOperation.ApplyRegistryEntriesNVDB(AppDomain.CurrentDomain.BaseDirectory + "\\common\\EnableSharepointAdmin.reg", sqlAdmin, sqlAdminPwd);
                            }
                            else
                            {
                                MessageBox.Show("SQL Admin details are not configured in this machine.Please configure admin details by connecting this machine as Agent to establish TFS Connection", "Information");
                            }
                        }
                        else
                        {
                            // The copy passes overwrite = true, so an earlier DockitSPMgrJob.exe
                            // in the config folder is replaced on every re-provision.
                            System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory + "\\common\\DockitSPMgrJob.exe", TaskManagerBase.ConfigFolderPath + "\\DockitSPMgrJob.exe", true);
                            ApplicationFileOperation.ApplyRegistryEntriesNV(AppDomain.CurrentDomain.BaseDirectory + "\\common\\EnableSharepointAdmin.reg", ExecuteSql.NVAdmin, ExecuteSql.NVAdminpwd);
                        }
                    }
                    else
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReprovisionAgent", "ConfigFolderPath itself not present. Provisioning Not Done");
                    }
                }

                //Starts Here
                DBConnectionString dbConnection = new DBConnectionString();
                // NETBIOSDOMAIN was set by reProvision_Click just before this method was called,
                // so it names the agent being provisioned.
                string agentName = TaskManagerBase.NETBIOSDOMAIN;


                // ProvisionOnPremises returns an object with IfFail and IfSuccess callbacks. A
                // failure goes to handleProvisioningFailure; a success reads the farm dictionary
                // from manageMethod.OperationResult().
                manageMethod.CreateManageObject<Provisioner>().ProvisionOnPremises(agentName)
                    .IfFail(exception =>
                    {
                        handleProvisioningFailure();
                    })

                    .IfSuccess(manageObject =>
                    {
                        try
                        {
                            // manageMethod.OperationResult().Result returns Dictionary<Common.ContextInfo, bool> from ProvisionAgent method
                            Dictionary<ContextInfo, bool> farmTypes = manageMethod.OperationResult().Result as Dictionary<ContextInfo, bool>;
                            int Index = 0;
                            int index1 = 0;
                            // The list is rebuilt on every successful run, so contexts from
                            // earlier runs are not kept.
                            storedContextInfoList = new List<ContextInfo>();
                            // Each returned context gets its Url copied into AgentName and is then
                            // stored. The dictionary's bool values are not read. If the as-cast
                            // gives null, this loop throws and the catch at the end of this lambda
                            // handles it.
                            foreach (ContextInfo contextInfo in farmTypes.Keys)
                            {                          
                                contextInfo.AgentName = contextInfo.Url;                           
                                storedContextInfoList.Add(contextInfo);
                            }
                            // The browser is unregistered before either branch runs, so it happens
                            // in both silent and normal mode.
                            TaskManagerBase.UnRegisterBrowser();
                            // In silent mode a single standalone agent is registered for this
                            // machine, and the farm contexts collected above are not used.
                            if (IsSilentOperation)
                            {
                                // Adding Standalone Agent
                                WebApplicationModel webAppModel = new WebApplicationModel();
                                // The window handle comes from a ManageFarm object, and reading
                                // .Result blocks this thread until that value is ready.
                                IntPtr hWnd = (IntPtr)manageMethod.CreateManageObject<ManageFarm>().GetApplicationWindow().Result;
                                 webAppModel.ParentHandle = hWnd as IntPtr?;
                                webAppModel.ApplicationName = "Standalone";
                                webAppModel.ApplicationType = CommonUtil.ApplicationType.Standalone;
                                webAppModel.FarmName = agentName;
                                webAppModel.FarmId = 0;
                                webAppModel.Id = 0;
                                webAppModel.LoginUsername = "";
                                webAppModel.LoginPassword = "";
                                webAppModel.MachineName =Environment.MachineName;

                            // Registers the standalone agent with Id 0, empty credentials and the
                            // StandaloneAgent type as an int.
                            ManageProcess.ReProvisionAgent( webAppModel.Id,webAppModel.FarmName,
                                       webAppModel.MachineName, webAppModel.LoginUsername, webAppModel.LoginPassword,
                                       (int)CommonUtil.ApplicationType.StandaloneAgent, webAppModel.SavePassword);
                            // The agent name joins the farm name and the machine name. For
                            // example, farm FARM on machine HOST gives FARM(HOST).
                            AddAgentObject( new ContextInfo()  { AgentName = webAppModel.FarmName+"("+webAppModel.MachineName+")" });
                            }
                            else
                            {
                                // The break at the end of this loop body always runs after the
                                // first context, because the count check inside the loop always
                                // holds there. Only the first stored context is processed.
                                foreach (ContextInfo data in storedContextInfoList)
                                {
                                    data.Url.ToLower().ToLower();
                                    if ((storedContextInfoList.Count) > 0)
                                    {
                                        // When no owstimer process is running, the whole farm
                                        // block is skipped for this context, and the loop still
                                        // ends after it.
                                        Process[] SharepointProcesses = Process.GetProcessesByName("owstimer");
                                        // The job is schedule to run only when atleast one farm is available.
                                        int procid = 0;
                                        if (SharepointProcesses != null && SharepointProcesses.Length > 0)
                                        {
                                            // Each process Id is read in turn. An Id that cannot
                                            // be read is logged and the loop goes on with the next
                                            // process.
                                            for (int I = 0; I < SharepointProcesses.Length; I++)
                                            {
                                                try
                                                {
                                                    procid = SharepointProcesses[I].Id;
                                                }
                                                catch (Exception ex)
                                                {
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReprovisionAgent", ex.Message);
                                                }
                                            }

                                                // To get the farm type.
                                                SPFarmType farmType = ManageProcess.GetSPFarmType(data);
                                                // Only OnPremises farms have this machine's
                                                // information written back to the farm; other farm
                                                // types go straight on to registration.
                                                if (farmType == SPFarmType.OnPremises)
                                                {
                                                        ManageProcess.UpdateMachineInformationToFarm(data); 
                                                }
                                                try
                                                {
                                                    WebApplicationModel webAppModel = new WebApplicationModel();
                                                    // The parent window handle is fetched only when the
                                                    // context has no recorded memory process id, that is
                                                    // when it is null or 0.
                                                    if (data.MemoryProcessId == null || data.MemoryProcessId == 0)
                                                    {
                                                        IntPtr hWnd = (IntPtr)manageMethod.CreateManageObject<ManageFarm>().GetApplicationWindow().Result;
                                                        webAppModel.ParentHandle = hWnd as IntPtr?;
                                                        List<WebApplicationModel> webappmodellist = new List<WebApplicationModel>();
                                                        webappmodellist.Add(webAppModel);
                                                    }
                                                    //customized for favourites farms

                                                    webAppModel.ApplicationName = "Central Administration";
                                                    webAppModel.ApplicationType = CommonUtil.ApplicationType.CentralAdministration;
                                                    // FarmId and Id both take data.AgentID, and the
                                                    // credentials and machine name come from the farm
                                                    // context returned by provisioning.
                                                    webAppModel.FarmName = data.AgentName;
                                                    webAppModel.FarmId = data.AgentID;
                                                    webAppModel.Id = data.AgentID;
                                                    webAppModel.LoginUsername = data.Username;
                                                    webAppModel.LoginPassword = data.Password;
                                                    webAppModel.MachineName = data.MachineName;

                                                    // The farm type enum is passed as its int value, so
                                                    // the stored type follows SPFarmType's numbering.
                                                    ManageProcess.ReProvisionAgent(webAppModel.Id, webAppModel.FarmName, 
                                                        webAppModel.MachineName, webAppModel.LoginUsername, webAppModel.LoginPassword, 
                                                        (int)farmType, webAppModel.SavePassword);

                                                    ForSilentSource = false;
                                                    bool isLocalMachine = false;
                                                    // string.Equals is ordinal and case-sensitive, so a
                                                    // context machine name of host01 on a machine named
                                                    // HOST01 is treated as not local.
                                                    if (data.MachineName.Equals(Environment.MachineName))
                                                    {
                                                        isLocalMachine = true;
                                                    }
                                                    else
                                                    {
                                                        isLocalMachine = false;
                                                    }

                                                    ///Calling to Agent Main Function
                                                    var node = new SPNode();
                                                    // The image is looked up by the model's machine
                                                    // name, which was copied from the context just
                                                    // above.
                                                    var imageData = node.GetMachineImage(webAppModel.MachineName);
                                                    // A context that has an AgentName keeps it;
                                                    // otherwise the agent is named from the farm name
                                                    // and the machine name, as in FARM(HOST).
                                                    if (data.AgentName != null)
                                                    {
                                                        AddAgentObject(new ContextInfo() { AgentName = data.AgentName, AgentImage = imageData, IsLocalMachine = isLocalMachine, FarmName = webAppModel.FarmName });
                                                    }
                                                    else
                                                    {
                                                        AddAgentObject(new ContextInfo() { AgentName = webAppModel .FarmName + "(" +webAppModel.MachineName+ ")" , AgentImage = imageData, IsLocalMachine = isLocalMachine, FarmName = webAppModel.FarmName });
                                                    }
                                                    index1 = index1 + 1;
                                                }
                                                catch (Exception ex)
                                                {
                                                    // After a failure in the block above, the same
                                                    // Central Administration model is rebuilt and
                                                    // ReProvisionAgent is called again, but
                                                    // AddAgentObject is not called for this context.
                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReprovisionAgent", ex.Message);

                                                    WebApplicationModel webAppModel = new WebApplicationModel();
                                                    if (data.MemoryProcessId == null || data.MemoryProcessId == 0)
                                                    {
                                                        IntPtr hWnd = (IntPtr)manageMethod.CreateManageObject<ManageFarm>().GetApplicationWindow().Result;

                                                        webAppModel.ParentHandle = hWnd as IntPtr?;
                                                        List<WebApplicationModel> webappmodellist = new List<WebApplicationModel>();
                                                        webappmodellist.Add(webAppModel);

                                                    }


                                                    webAppModel.ApplicationName = "Central Administration";
                                                    webAppModel.ApplicationType = CommonUtil.ApplicationType.CentralAdministration;
                                                    webAppModel.FarmName = data.AgentName;
                                                    webAppModel.FarmId = data.AgentID;
                                                    webAppModel.Id = data.AgentID;
                                                    webAppModel.LoginUsername = data.Username;
                                                    webAppModel.LoginPassword = data.Password;
                                                    webAppModel.MachineName = data.MachineName;

                                                    ManageProcess.ReProvisionAgent(webAppModel.Id, webAppModel.FarmName, 
                                                        webAppModel.MachineName, webAppModel.LoginUsername, webAppModel.LoginPassword,
                                                        (int)farmType, webAppModel.SavePassword);

                                                    // The cursor override is cleared before leaving. The
                                                    // break ends the foreach, because the process loop
                                                    // has already finished at this point.
                                                    Mouse.OverrideCursor = Cursors.Arrow;
                                                    break;
                                                    
                                                }
                                        }
                                        break;
                                    }
                                }
                            }                            
                            // messageBoxResult is set to Yes whether this block completes or fails
                            // in the catch below.
                            messageBoxResult = MessageBoxResult.Yes;
                            index1 = index1 + 1;
                        }
                        catch (Exception ex)
                        {
                            messageBoxResult = MessageBoxResult.Yes;
                            Mouse.OverrideCursor = Cursors.Arrow;
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "ReprovisionAgent", ex.Message);
                        }
                    });

                // Handles a failed ProvisionOnPremises call. It restores the cursor, builds a
                // message naming the NETBIOSDOMAIN machine, and passes the failure to
                // ExceptionManager.ReThrowException. It then throws a plain Exception of its own.
                void handleProvisioningFailure()
                {
                    this.Cursor = Cursors.Arrow;
                    // ThrowToMainAppDomain is subscribed again on every call, so repeated failures
                    // add one more handler each time.
                    Dispatcher.UnhandledException += new System.Windows.Threading.DispatcherUnhandledExceptionEventHandler(ThrowToMainAppDomain);
                    manageMethod.ExceptionHandlerResult.ExceptionMessage = Environment.NewLine + "Connection not possible. Please ensure that SharePoint is running in the machine '" + TaskManagerBase.NETBIOSDOMAIN + "'.";
                    new ExceptionManager().ReThrowException(manageMethod.ExceptionHandlerResult);
                    throw new Exception();
                }
                // The override cursor is cleared after the provisioning chain returns, on both the
                // success path and the failure path.
                Mouse.OverrideCursor = Cursors.Arrow;

            }
            catch (Exception ex)
            {
                // Any exception that leaves the chain, including the one thrown by
                // handleProvisioningFailure if it reaches here, is written to the exception log
                // under the provisioning label.
                ExceptionManager.WriteToExceptionLog(ex, "Provisioning (AddAgentMethod)");
            }
        }
     
        /// <summary>
        /// Gets the associated SPFarmType based on the passed string value
        /// </summary>
        /// <param name="Type"> a string value that represents a SPFarmType</param>
        public SPFarmType GetFarmType(string Type)
        {
            // Compares the argument with each enum name using ordinal, case-sensitive equality.
            // For example, "OnPremises" maps to OnPremises.
            SPFarmType farmType;
            if (SPFarmType.OnlineOffice365.ToString().Equals(Type))
            {
                farmType = SPFarmType.OnlineOffice365;
            }
            else if (SPFarmType.OnPremises.ToString().Equals(Type))
            {
                farmType = SPFarmType.OnPremises;
            }
            else if (SPFarmType.OnlineCrossFarm.ToString().Equals(Type))
            {
                farmType = SPFarmType.OnlineCrossFarm;
            }
            else if (SPFarmType.OnlineSharePoint.ToString().Equals(Type))
            {
                farmType = SPFarmType.OnlineSharePoint;
            }
            else
            {
                // Any text that matches none of the names falls back to Standalone, including null
                // and a different case such as "onpremises".
                farmType = SPFarmType.Standalone;
            }
            return farmType;
        }

        /// <summary>
        /// implements IDisposable.Dispose
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Nothing to dispose."), SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity", Justification = "Member Logic is not complex. Refactoring will have to done braking the normal implementation.")]
        public void Dispose()
        {
        }

        /// <summary>
        /// Sets the admin information in the common settings in console
        /// </summary>
        /// <param name="sender">sender object.</param>
        /// <param name="e">event arguments.</param>
        /// 
        private void ProvisionDetails_Click(object sender, RoutedEventArgs e)
        {
            // The clicked button sits inside a data template, so its TemplatedParent is the row's
            // ContentPresenter, whose Content is the row's AgentViewModel. A null at either step
            // throws and is logged by the catch.
            try
            {
                this.Cursor = Cursors.Wait;
                Button button = sender as Button;
                ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
                AgentViewModel provisionAgent = contentPresenter.Content as AgentViewModel;
                // Only Yes removes the server; None, when the dialog closes without a choice, keeps it.
                if (CloseAction("Are you sure that you want to remove SharePoint Server '" + provisionAgent.AgentName + "'?", 130) == MessageBoxResult.Yes)
                {
                    // RemoveProvisioningAgent queues its work and returns at once, so the cursor
                    // goes back to Arrow before the agent has actually been removed.
                    RemoveProvisioningAgent(provisionAgent, true);
                }
                this.Cursor = Cursors.Arrow;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "RemoveButtonClick", ex.Message);
            }
        }

        internal void RemoveProvisioningAgent(AgentViewModel provisionAgent, bool isLoadNeeded)
        {
            // The agent is removed from the store on a thread-pool thread, and only after that is
            // it taken out of the on-screen collection.
            Task.Run(() =>
            {
                ManageProcess.RemoveAgentFromList(provisionAgent.ID);

                // The collection change and the layout update run through the application
                // dispatcher, because WPF objects can only be changed on the thread that owns
                // them.
                System.Windows.Application.Current.Dispatcher.Invoke(() =>
                {
                    agentViewCollection.Remove(provisionAgent);
                    favouriteSiteCollectionList.UpdateLayout();
                });
            });
        }

        private async void TestDatabaseClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // When the button is not inside a ContentPresenter, or the row item is not an
                // AgentViewModel, no test runs and the cursor is simply restored.
                this.Cursor = Cursors.Wait;
                Button button = sender as Button;
                ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
                if (contentPresenter != null)
                {
                    AgentViewModel provisionAgent = contentPresenter.Content as AgentViewModel;
                    if (provisionAgent != null)
                    {
                        TestDatabaseConnection(provisionAgent);
                    }
                }
                this.Cursor = Cursors.Arrow;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "DatabaseTestClick", ex.Message);
            }
        }
        private void GearSetting(object sender, RoutedEventArgs e)
        {
            // Opens the same SQL settings dialog as Provisiondetails; the only difference is that
            // Et3hJZ is cleared first.
            Et3hJZ = null;
            Dialogs.SQLSettings sql = new Dialogs.SQLSettings(true, this);
            // When ownerWindow is null, the dialog opens without an owner.
            if (ownerWindow != null)
            {
                sql.Owner = ownerWindow;
            }
            sql.Activate();
            sql.ShowDialog();
        }

        private void Provisiondetails(object sender, RoutedEventArgs e)
        {
            // Same dialog and owner handling as GearSetting, but Et3hJZ is left as it is.
            Dialogs.SQLSettings sql = new Dialogs.SQLSettings(true, this);
            if (ownerWindow != null)
            {
                sql.Owner = ownerWindow;
            }
            sql.Activate();
            sql.ShowDialog();
        }
        /// <summary>
        /// This method is opens the setting dialog window
        /// </summary>
        /// <param name="sender"> sender object.</param>
        /// <param name="e">event args.</param>
        ///    

        private void CommonSetting_Click(object sender, RoutedEventArgs e)
        {
            // Passes setting 1 to CommonSettingWindow, while notification_Click passes 0 for the
            // same dialog.
            Button button = sender as Button;
            CommonSettingWindow(button, 1);
        }

        private void CommonSettingWindow(Button button, int setting)
        {
            // Neither cast result is checked for null, so a button outside a row template throws
            // here, and neither caller catches the error.
            ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
            AgentViewModel provisionAgent = contentPresenter.Content as AgentViewModel;
            // The dialog is kept in settingsDailogue, and each call replaces the previous instance
            // before showing the new one modally.
            settingsDailogue = new Dialogs.CommonSettings(provisionAgent, _welcomepage, setting);
            settingsDailogue.Owner = ownerWindow;
            settingsDailogue.Activate();
            settingsDailogue.ShowDialog();
        }

        private void GotFocus(object sender, MouseButtonEventArgs e)
        {
            Dialogs.SQLSettings sqlSetting = new Dialogs.SQLSettings(true, this);
            // Unlike GearSetting, this method sets the owner without checking ownerWindow for null.
            sqlSetting.Owner = ownerWindow;
            sqlSetting.Activate();
            sqlSetting.ShowDialog();
        }
        /// <summary>
        /// This method is used to show the setting dialog window.
        /// </summary>
        /// <param name="sender">sender object.</param>
        /// <param name="e">event args.</param>
        private void notification_Click(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;
            // Same path as CommonSetting_Click, but with setting 0.
            CommonSettingWindow(button, 0);
        }
        /// <summary>
        /// Closes the popup agent list.
        /// </summary>
        /// <param name="sender">sender object.</param>
        /// <param name="e">event args.</param>
        /// 
        private void MainGrid_MouseLeave(object sender, RoutedEventArgs e)
        {
            // Hides the agent popup grid as soon as the pointer leaves the main grid.
            agentListPopupGrid.Visibility = Visibility.Collapsed;
        }

        private void naviagteGoButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The row's AgentViewModel is selected in agentsList before LoadWebapplicationPage
                // runs, so the list selection matches the row whose Go button was clicked.
                Button button = sender as Button;
                ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
                if (contentPresenter != null)
                {
                    AgentViewModel agentViewModel = contentPresenter.Content as AgentViewModel;
                    if (agentViewModel != null)
                    {
                        agentsList.SelectedItem = agentViewModel;
                        LoadWebapplicationPage(agentViewModel);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "naviagteGoButton_Click", ex.Message);
            }
        }

        private void agentListBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if ((e.Key == Key.Return))
                {
                    AgentViewModel agentViewModel = agentsList.SelectedItem as AgentViewModel;
                    // A null selection is passed straight to LoadWebapplicationPage. Any
                    // resulting exception is logged by the catch.
                    LoadWebapplicationPage(agentViewModel);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "agentListBox_KeyDown", ex.Message);
            }
        }
        private void userRow_Loaded(object sender, RoutedEventArgs e)
        {
            // Each row's Loaded event sets ers to true; nothing in this page sets it back.
            ers = true;
        }

        private void Agent_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void FavouriteProceed_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Gets the favourite farm's ContextInfo from the row template the same way the
                // other row buttons do.
                Button button = sender as Button;
                ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
                ContextInfo contextInfo = contentPresenter.Content as ContextInfo;
                // The panels are switched before ConnectAgent is built, so if its constructor
                // throws, the connect panel is already showing when the error is logged.
                _welcomepage.favouriteFarmPanel.Visibility = Visibility.Collapsed;
                _welcomepage.connectAgentPanel.Visibility = Visibility.Visible;
                _welcomepage.farmProperty = new ConnectAgent(_welcomepage, ApplicationMode.NormalMode, contextInfo);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectagent", "FavouriteProceed_Click", ex.Message);
            }
        }

        private void LoadAsStartUp_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;
                ContentPresenter contentPresenter = button.TemplatedParent as ContentPresenter;
                // Builds a ConnectAgent for the clicked favourite farm and shows it in a new popup
                // anchored to the button.
                ContextInfo contextInfo = contentPresenter.Content as ContextInfo;
                // Each click creates a new ConnectAgent and a new popup, replacing the one held in
                // _welcomepage.
                _welcomepage.farmProperty = new ConnectAgent(contextInfo, _welcomepage);
                _welcomepage.farmPopup = new Popup();
                _welcomepage.farmPopup.PlacementTarget = button;
                _welcomepage.farmPopup.Child = _welcomepage.farmProperty;
                _welcomepage.farmPopup.Focusable = true;
                _welcomepage.farmPopup.StaysOpen = false;
                // A newly created Popup starts closed, so this toggle always opens it. StaysOpen =
                // false closes it again when the user clicks outside it.
                _welcomepage.farmPopup.IsOpen = !_welcomepage.farmPopup.IsOpen;
                esd = _welcomepage.farmPopup;
                // Escape is bound to a new RoutedCommand on the popup itself, so pressing it while
                // focus is inside the popup runs ClosePopupCommand_Executed. Focusable lets the
                // popup take that keyboard focus.
                RoutedCommand closeCommand = new RoutedCommand();
                closeCommand.InputGestures.Add(new KeyGesture(Key.Escape));
                _welcomepage.farmPopup.CommandBindings.Add(new CommandBinding(closeCommand, ClosePopupCommand_Executed));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("selectAgent", "loadAsStartUp_Click", ex.Message);
            }
        }

        private void ClosePopupCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (_welcomepage != null && _welcomepage.farmPopup != null)
                {
                    // esd was set to this same popup when it was opened, so an open popup is
                    // closed by setting IsOpen to the opposite of its current state.
                    _welcomepage.farmPopup.IsOpen = !esd.IsOpen;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "SiteCollectionPrevious_Click", ex.Message);
            }
        }

        private void SiteCollectionPrevious_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // On the first page nothing moves; the Previous button is only hidden.
                if (PageIndex > 0)
                {
                    PageIndex--;
                    agrListView.View.Refresh();
                    lbl_PageNumber.Content = PageIndex + 1;
                    lbl_TotalPages.Content = pages;
                    // When the first page is reached, btn_PreviousPage is hidden again.
                    if (PageIndex < 1)
                    {
                        btn_PreviousPage.Visibility = Visibility.Collapsed;
                    }
                }
                else
                {
                    btn_PreviousPage.Visibility = Visibility.Collapsed;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "SiteCollectionPrevious_Click", ex.Message);
            }
        }

        private void CleanScheduleTasks()
        {
            try
            {
                // The schedule product handle and the task runner path are set before the loop, so
                // every task query and delete below runs with them in place.
                string taskFolderName = "";
                // Sets the identifier values for the product like the product's Name , ProgID and handle.
                ScheduleTask.AssociateProductScheduleHandle(TaskManagerBase.JobSchedulerProgID, TaskManagerBase.JobSchedulerHandle);
                // Sets Current Task Runner exe full path.
                ScheduleTask.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";

                // Check the tasks folder is exists for creating folders for each tasks
                if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                {
                    // Get the tasks folder paths under the Temp\<Product_Name>\Tasks
                    string[] TasksFolderArray = Directory.GetDirectories(TaskManagerBase.TasksFolderPath);
                    // Each task folder's name is used as the task ID; for example, a folder path
                    // ending in \Tasks\1234 gives 1234. A task is deleted only if it exists and is
                    // not running. An error on one folder is logged and the next folder is still
                    // checked.
                    foreach (string taskFolder in TasksFolderArray)
                    {
                        try
                        {
                            // gets the Task ID for each task by extracting the task folder path
                            taskFolderName = taskFolder.Substring(taskFolder.LastIndexOf("\\") + 1);
                            // Checks the Task ID is exists in the schedule task users workstation
                            // Deletes the outdated scheduled task created in SPMgr Scheduled Task folder
                            if (ScheduleTask.IsTaskExists(taskFolderName, true) && !ScheduleTask.IsTaskRunning(taskFolderName))
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanScheduleTasks", string.Format("Deleting Schedule Task '{0}'", taskFolderName));
                                ScheduleTask.DeleteTask(taskFolderName);
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanScheduleTasks", ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanScheduleTasks", ex);
            }
        }

        /// <summary>
        /// Cleans the Tasks and Task History folders.
        /// </summary>
        private void CleanTaskandHistories()
        {
            try
            {
                // Drops the task database named in the source SQL settings, then deletes the
                // config folder. Everything runs in one try block, so the first failure stops all
                // later steps.
                DBConnectionString DBCS = new DBConnectionString();
                // Gets the SQL connection string from the Machine Info service
                string connectionString = DBCS.GetConnectionString();
                string databaseName = "";
                // Gets the SQL database name from the SQL settings provided by the user
                try
                {
                    // When the settings cannot be read, the error is logged and databaseName stays
                    // empty for the SQL below.
                    ConfigurationSettings config = ConfigurationSettings.CreateInstance(false);
                    if (config != null)
                    {
                        databaseName = config.SourceSQL.DatabaseName;
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanTaskandHistories", "Database Name", ex);
                }

                #region Delete Database
                //Connect to MAster db to drop taskmanager db
                string quotedDatabaseName = (databaseName ?? "").Replace("]", "]]");
                // The connection switches to master before dropping, because SQL Server does not
                // allow a database to be dropped from a connection that is using it.
                SqlConnection deleteCon = new SqlConnection(connectionString);
                deleteCon.Open();
                deleteCon.ChangeDatabase("master");
                string dropTaskMgrDB = @"drop database [" + quotedDatabaseName + "]";
                SqlCommand dropCmd = new SqlCommand(dropTaskMgrDB, deleteCon);

                string setDBToUserMode = "ALTER DATABASE [" + quotedDatabaseName + "] set single_user with rollback immediate";
                SqlCommand deleteDBCmd = new SqlCommand(setDBToUserMode, deleteCon);
                // Setting the database to single_user with rollback immediate first ends other
                // sessions and rolls back their work, so the drop that follows is not blocked by
                // open connections.
                deleteDBCmd.ExecuteNonQuery();

                dropCmd.ExecuteNonQuery();

                deleteCon.Close();
                #endregion

                #region Delete OSD FOlders
                // Checks the config folder is exists and deletes it
                if (Directory.Exists(TaskManagerBase.ConfigFolderPath))
                {
                    // Reached only after every SQL step has succeeded; a connection or SQL error
                    // jumps to the catch and leaves the config folder in place.
                    Directory.Delete(TaskManagerBase.ConfigFolderPath, true);
                }

                #endregion
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanTaskandHistories", ex);
            }
        }

        /// <summary>
        /// Logic change for reconfigure cloud process
        /// </summary>
        private void CleanConfig()
        {
            // The logo file is deleted on its own first, and then the recursive delete removes
            // everything else under ConfigFolderPath.
            try
            {
                // Check the config folder is exists for deleting cloud settings
                if (Directory.Exists(TaskManagerBase.ConfigFolderPath))
                {
                    // Check the logo is exists on the config folder to delete cloud settings 
                    if (System.IO.File.Exists(TaskManagerBase.ConfigFolderPath + "\\logo.png"))
                    {
                        // Deletes the Client Logo on the User' folder to refresh
                        System.IO.File.Delete(TaskManagerBase.ConfigFolderPath + "\\logo.png");
                    }
                    // Deletes all cloud settings associated files on DockitM folder
                    Directory.Delete(TaskManagerBase.ConfigFolderPath, true);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanScheduleTasks", ex);
            }
        }

        /// <summary>
        /// Delete settings file and read from settings tool
        /// </summary>
        private void ResetAllSettings()
        {
            try
            {
                // CleanConfig runs first and catches its own errors, so the user and common folder
                // deletions still run after it. In the rest of this method a single exception
                // stops all remaining deletions.
                CleanConfig();


                // Checks the Host Machine User AppData folder is exists 
                if (Directory.Exists(TaskManagerBase.UserAppDataPath))
                {
                    // Deletes the Host Machine right click agent settings and activity logs
                    if (Directory.Exists(TaskManagerBase.SettingsFolderPath))
                    {
                        // User-level settings and activity logs are deleted only when the user
                        // AppData root exists.
                        Directory.Delete(TaskManagerBase.SettingsFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.ActivityLogFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.ActivityLogFolderPath, true);
                    }
                }

                // Checks the Common User AppData folder is exists
                if (Directory.Exists(TaskManagerBase.CommonUserDataPath))
                {
                    // Deletes the tasks and task history 
                    // Temp folder deleted since this applies to previous source DSPServerConfig copy process
                    if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                    {
                        // Tasks, task history, backups, audits and the temp folder are each
                        // deleted only if they exist and only when the common data root exists.
                        Directory.Delete(TaskManagerBase.TasksFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TaskHistoryFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.TaskHistoryFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.BackupFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.BackupFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TaskAuditsPath))
                    {
                        Directory.Delete(TaskManagerBase.TaskAuditsPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TempFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.TempFolderPath, true);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "CleanTaskandHistories", ex);
            }
        }

        private void Home_Click(object sender, RoutedEventArgs e)
        {
            // Opens the same registration dialog as AddAgent_Click, but with ownerWindow as its
            // owner and without a try block around it.
            Dialogs.RegisterAgent registerAgent = new Dialogs.RegisterAgent(this);
            // The registration dialog is owned by ownerWindow and is modal, so the page stays blocked
            // until the dialog closes.
            registerAgent.Owner = ownerWindow;
            registerAgent.Activate();
            registerAgent.ShowDialog();
        }
    }
}
