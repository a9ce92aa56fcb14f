/*
 * Runs a four-step wizard page that builds a snapshot task: an agent step, a site step, a
 * site-tree explorer and a task-settings page, each shown in the frmWizard frame. The left menu's
 * selected index is the single source of truth for the step, so Next, Back and Cancel only change
 * lstMenus.SelectedIndex and lstMenus_SelectionChanged does the navigation. On the settings page,
 * saving copies the chosen tree node, name and description into the shared TaskSettings. It then
 * matches the source URL against provisioned site collections in the database and either stores
 * and runs the task or opens the agent registration dialog. The hosting tab is closed afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using Microsoft.Win32;
using System.Diagnostics;
using System.Windows.Controls.Ribbon;
using Pelvera.DockitSPMgr.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.Pages;
using System.Data.SqlClient;
using Pelvera.SPInsight.Utilities;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Schedule;
namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for TakeSnapShot.xaml
    /// </summary>
    public partial class TakeSnapShot : Page
    {
        #region Fields
        /// <summary>
        /// Created only by SetTaskContent when the task type is "T101"; step 2 of the menu and the
        /// save path both read its controls.
        /// </summary>
        private TakeSnapShotExplorer _dlgFecthChildData;
        /// <summary>
        /// Settings object passed in by the caller; the save path fills its source site, name,
        /// description, agent and customization, then persists it with Save().
        /// </summary>
        internal TaskSettings m_TaskSettings;
        /// <summary>
        /// Tracks job runner processes launched by AddTaskRunner and receives their Exited events.
        /// </summary>
        private TaskRuntimeMonitor _taskRunTimManager = new TaskRuntimeMonitor();
        /// <summary>
        /// Final wizard page holding the task name, description and schedule controls; it is given
        /// this page so it can call back into it.
        /// </summary>
        private SnapShotTaskSettings replicationTaskSettings;
        internal SelectAgent _agentsSelector;
        /// <summary>
        /// The site selector is built from the agent selector, so the sites it lists depend on the
        /// agent chosen on step 0.
        /// </summary>
        internal SelectSite _siteSelector;
        private IActions mainFormActions;
        /// <summary>
        /// When true, step 3 disables the task name box so an existing task keeps its name.
        /// </summary>
        internal bool Editmode = false;
        #endregion
        #region Constructors
        public TakeSnapShot(TaskSettings taskSettings, bool isEditMode)
        {
            
            // Named controls such as lstMenus and frmWizard exist only after InitializeComponent,
            // so it must run first.
            InitializeComponent();

            m_TaskSettings = taskSettings;
            Editmode = isEditMode;
            // The shell window hosts the wizard's tab; saving closes the tab through it.
            mainFormActions = System.Windows.Application.Current.MainWindow as IActions;
            // Copies the application's ThemeBrush into this page's resources so lookups from this
            // page resolve to the same brush.
            this.Resources["ThemeBrush"] = System.Windows.Application.Current.Resources["ThemeBrush"];
            MetroMenu menu = new MetroMenu("Settings");
            lstMenus.DataContext = menu; 
            lstMenus.SelectedIndex = 0;
            replicationTaskSettings = new SnapShotTaskSettings(this);
            _agentsSelector = new SelectAgent(this);
            _siteSelector = new SelectSite(_agentsSelector);
            // Double-clicking a site acts like pressing Next, which moves from the site step to
            // the explorer step.
            _siteSelector.lstSites.MouseDoubleClick +=new MouseButtonEventHandler(lstSites_MouseDoubleClick);
            // Runs last because it creates the explorer page and hands this frame's
            // NavigationService to Navigator; for "T101" it also shows the explorer in the frame.
            SetTaskContent();

        }

        void lstSites_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
           NextAction();
        }
        /// <summary>
        /// Lighter constructor that only loads the XAML and stores the settings; the step pages,
        /// selectors and menu data are left unset.
        /// </summary>
        public TakeSnapShot(TaskSettings taskSettings)
        {
            InitializeComponent();
            m_TaskSettings = taskSettings;
          
        }

        #endregion

        #region Replication Wizard events
        #region Left navigation menu

        /// <summary>
        /// Maps the menu index to a page: 0 agent, 1 site, 2 explorer, 3 settings. column1 is 0
        /// wide on the first step and column2 on the last, 40 otherwise, and the Next button reads
        /// "Save" only on step 3.
        /// </summary>
        private void lstMenus_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            switch (lstMenus.SelectedIndex)
            {
                case 0:
                    txtTitle.Visibility = Visibility.Hidden;
                    btnBack.IsEnabled = false;
                    btnNext.IsEnabled = true;
                    btnNext.Content = "Next";
                    frmWizard.NavigationService.Navigate(_agentsSelector);
                    column1.Width = new GridLength(0);
                    column2.Width = new GridLength(40);
                    break;
                case 1:
                    txtTitle.Visibility = Visibility.Visible;
                    btnBack.IsEnabled = true;
                    btnNext.IsEnabled = true;
                    btnNext.Content = "Next";
                    column1.Width = new GridLength(40);
                    column2.Width = new GridLength(40);
                    frmWizard.NavigationService.Navigate(_siteSelector);
                    break;
                case 2:
                    txtTitle.Visibility = Visibility.Visible;
                    btnBack.IsEnabled = true;
                    btnNext.IsEnabled = true;
                    btnNext.Content = "Next";
                    column1.Width = new GridLength(40);
                    column2.Width = new GridLength(40);
                    // Locks the explorer's source URL box and fills it from the site picked on
                    // step 1; with no site picked the box keeps its earlier text.
                    _dlgFecthChildData.bSourceUrl.IsEnabled = false;
                    string name =GetSelectedSiteUrl();
                    if (name != "")
                        _dlgFecthChildData.bSourceUrl.Text = name;
                    frmWizard.NavigationService.Navigate(_dlgFecthChildData);
                    break;
                case 3:
                    txtTitle.Visibility = Visibility.Visible;
                    btnBack.IsEnabled = true;
                    btnNext.IsEnabled = true;
                    btnNext.Content = "Save";
                    column1.Width = new GridLength(40);
                    column2.Width = new GridLength(0);
                    frmWizard.NavigationService.Navigate(replicationTaskSettings);
                    // The task name is what ScheduleTaskSettings and the job runner look the task
                    // up by, so editing keeps it fixed.
                    if (Editmode)
                    {
                        replicationTaskSettings.txtTaskName.IsEnabled = false;
                    }
                    break;


            }
        }


        /// <summary>
        /// Returns the URL of the selected SiteModel, or "" when the selector, its list or a
        /// selection is missing.
        /// </summary>
        private string GetSelectedSiteUrl()
        {
            string name = "";
            if (_siteSelector != null && _siteSelector.lstSites != null)
            {
                if (_siteSelector.lstSites.SelectedItem != null)
                {
                    SiteModel selSite = _siteSelector.lstSites.SelectedItem as SiteModel;
                    name = selSite.URL;
                }
            }
            return name;
        }

        /// <summary>
        /// Moves one step back by setting the menu index, which triggers the navigation. Only one
        /// type test can match the current page; on the agent step none does, so Back does nothing
        /// there.
        /// </summary>
        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            if (frmWizard.Content != null)
            {
                if (frmWizard.Content is SnapShotTaskSettings)
                {
                    lstMenus.SelectedIndex = 2;
                }
                if (frmWizard.Content is TakeSnapShotExplorer)
                {
                    lstMenus.SelectedIndex = 1;
                }
                if (frmWizard.Content is SelectSite)
                {
                    lstMenus.SelectedIndex = 0;
                }
            }
        }

        #endregion

        private void frmWizard_Navigating(object sender, NavigatingCancelEventArgs e)
        {

        }

        private void frmWizard_Navigated(object sender, NavigationEventArgs e)
        {

        }

        #endregion

        #region general event handlers
        /// <summary>
        /// core action for next button
        /// </summary>
        /// 
        public void NextAction()
        {
            // Moves forward one step through the menu index: agent to 1, site to 2, explorer to 3.
            // On the settings page no branch matches; storing the task is done by
            // SaveSnapShotTask.
            if (frmWizard.Content != null)
            {
                if (frmWizard.Content is TakeSnapShotExplorer)
                {
                    lstMenus.SelectedIndex = 3;
                }
                else if (frmWizard.Content is SelectAgent)
                {
                    lstMenus.SelectedIndex = 1;
                }
                else if (frmWizard.Content is SelectSite)
                {
                    lstMenus.SelectedIndex = 2;
                }



            }
        }
        /// <summary>
        /// To handle next button clicks for various contents
        /// </summary>
        private void btnNext_Click(object sender, RoutedEventArgs e)
        {
            NextAction();
        }



        /// <summary>
        /// Uses the same page-to-index mapping as Back, so Cancel steps back one page instead of
        /// leaving the wizard.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            if (frmWizard.Content != null)
            {
                if (frmWizard.Content is SnapShotTaskSettings)
                {
                    lstMenus.SelectedIndex = 2;
                }
                if (frmWizard.Content is TakeSnapShotExplorer)
                {
                    lstMenus.SelectedIndex = 1;
                }
                if (frmWizard.Content is SelectSite)
                {
                    lstMenus.SelectedIndex = 0;
                }
            }
        }

        
        /// <summary>
        /// core save action
        /// </summary>
        /// 
        private void SaveSnapShotTask(object sender, RoutedEventArgs e)
        {
            // On the earlier pages this advances like Next; only on the settings page does it
            // build and store the task.
            if (frmWizard.Content != null)
            {
                #region SnapShot
                if (frmWizard.Content as SelectAgent != null)
                {
                    lstMenus.SelectedIndex = 1;
                }
                else if (frmWizard.Content as SelectSite != null)
                {
                    lstMenus.SelectedIndex = 2;
                }
                else if (frmWizard.Content as TakeSnapShotExplorer != null)
                {
                    lstMenus.SelectedIndex = 3;
                }
                else if (frmWizard.Content as SnapShotTaskSettings != null)
                {

                    // An empty name shows a message and stores nothing, leaving the tab open.
                    if (replicationTaskSettings.txtTaskName.Text != "")
                    {
                        #region replication
                        // The tree node selected in the explorer decides the snapshot scope; with
                        // nothing selected, SourceSite and jobType keep whatever values they
                        // already had.
                        object rootNode = _dlgFecthChildData.tvSiteNAvigator.SelectedItem;
                        TreeViewItem rootContent = null;
                        StackPanel Sp = null;
                        TreeViewItem rootParentContent = null;
                        string reference = string.Empty;
                        string parentWebId = "";
                        if (rootNode != null)
                        {
                            rootContent = _dlgFecthChildData.tvSiteNAvigator.SelectedItem as TreeViewItem;
                            // A parent node means the selection sits under a web, and that web's
                            // ID, lower-cased, is used as WebId for list snapshots.
                            rootParentContent = rootContent.Parent as TreeViewItem;
                            if (rootParentContent != null)
                            {
                                var nodeDetails = rootParentContent.Tag as NodeDetails;
                                parentWebId = nodeDetails.ID.ToLowerInvariant();

                            }

                            // The node header is a StackPanel whose tooltip carries the node's
                            // URL, which becomes SourceSite.URL.
                            Sp = (StackPanel)rootContent.Header;
                            reference = Sp.ToolTip.ToString();
                            var rootDetails = rootContent.Tag as NodeDetails;
                            int type = Convert.ToInt32(rootDetails.Type);

                            // A Web node gives scope 2 with its own ID as WebId. Any type other
                            // than Web or Site is treated as a list: scope 3, the parent's WebId
                            // and the node's ID as ListId. A Site node changes none of these
                            // fields.
                            if (type == (int)NodeType.Web)
                            {
                                m_TaskSettings.SourceSite.Scope = 2;
                                m_TaskSettings.SourceSite.WebId = rootDetails.ID.ToLowerInvariant();
                                m_TaskSettings.jobType = "SnapShot-Web";
                                m_TaskSettings.SourceSite.URL = reference;

                            }
                            else if (type != (int)NodeType.Site)
                            {
                                m_TaskSettings.SourceSite.Scope = 3;
                                m_TaskSettings.SourceSite.WebId = parentWebId;
                                m_TaskSettings.SourceSite.URL = reference;
                                m_TaskSettings.SourceSite.ListId = rootDetails.ID.ToLowerInvariant();
                                // Outlook calendar lists get the OutLook list type; every other
                                // list is stored as ContentList.
                                if (type == (int)ListType.OutLookCalendar)
                                {
                                    m_TaskSettings.SourceSite.ListType = Core.Models.ListType.OutLook;

                                }
                                else
                                {
                                    m_TaskSettings.SourceSite.ListType = Core.Models.ListType.ContentList;
                                }
                                m_TaskSettings.jobType = "SnapShot-List";
                            }
                        }


                        m_TaskSettings.TaskName = replicationTaskSettings.txtTaskName.Text;
                        m_TaskSettings.Description = replicationTaskSettings.txtDescription.Text;
                        #endregion
                        // Finds provisioned site collections whose URL equals the source URL or is
                        // a prefix of it, compared upper-cased. For example, a source of
                        // /sites/a/web1 matches a collection at /sites/a.
                        DBConnectionString dbConnStr = new DBConnectionString();
                        string connectString = dbConnStr.GetConnectionString();
                        SharePointContext context = new SharePointContext(connectString);
                        string Url = m_TaskSettings.SourceSite.URL;
                        var query = (from m in context.ProvisionSiteCollections.AsNoTracking()
                                     where m.Url.ToUpper() == Url.ToUpper() || Url.ToUpper().StartsWith(m.Url.ToUpper())
                                     select m).ToList();
                        // A match means an agent already serves the site, so the task can be
                        // stored and run; otherwise the registration dialog opens modally for this
                        // URL.
                        if (query.Count > 0)
                        {
                            AddTaskRunner(query);

                        }
                        else
                        {
                            RegisterAgent dlgRegAgent = new RegisterAgent(this, Url);
                            dlgRegAgent.ShowDialog();
                        }
                        // The tab is closed on both branches, after AddTaskRunner returns or the
                        // dialog closes, and also when AddTaskRunner stops early because the task
                        // is already running.
                        TabItem tbItm = Parent as TabItem;
                        if (tbItm != null)
                        {
                            mainFormActions.CloseTab(tbItm, false);
                        }
                    }
                    else
                    {
                        MessageBox.Show("Task Name cannot be empty", "Dockit SharePoint Manager", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);
                    }
                }

                #endregion

            }

        }
        /// <summary>
        /// Uses the first provisioning agent of the first matching collection's farm as the source
        /// agent and marks the task as type "T101".
        /// </summary>
        public void AddTaskRunner(List<ProvisionSiteCollection> agentsAvailable)
        {
            #region SnapShot
            if (agentsAvailable.Count > 0)
            {
                ProvisionAgent objAgents;
                objAgents = agentsAvailable.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();
                m_TaskSettings.SourceAgent.AgentName = objAgents.ServerName;
                m_TaskSettings.SourceAgent.AgentPortNumber = objAgents.Port;
                m_TaskSettings.TaskType = "T101";

                // Customization comes from the snapshot settings control in the explorer when one
                // is present; otherwise a full snapshot is stored.
                if (_dlgFecthChildData.retrieverSettingsparent.Children.Count > 0)
                {
                    SnapShotSettings o = _dlgFecthChildData.retrieverSettingsparent.Children[0] as SnapShotSettings;
                    Save(o);
                }
                else
                {
                    m_TaskSettings.InventoryCustomization.ApplyCustomization = false;
                    m_TaskSettings.InventoryCustomization.Settings = "Full";
                }
                // Schedule and task settings are saved before either run path, so the task is
                // stored even if starting it fails or it is already running.
                replicationTaskSettings.SaveScheduleSettings();
                
                m_TaskSettings.Save();
                // An existing scheduled task of this name is started through the scheduler's COM
                // ProgID, unless it is already running. Creation or start failures are only
                // written to the error log.
                if (ScheduleTaskSettings.IsTaskExists(m_TaskSettings.TaskName, true))
                {
                    if (ScheduleTaskSettings.IsTaskRunning(m_TaskSettings.TaskName))
                    {
                        MessageBox.Show("A scheduled task " + m_TaskSettings.TaskName + "  is already running.", "Run Now", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        return;
                    }
                    dynamic jobscheduler = null;
                    try
                    {
                        Type typeJobScheduler = Type.GetTypeFromProgID("DockitSPMgrScheduleMgr.JobScheduler");
                        jobscheduler = Activator.CreateInstance(typeJobScheduler);
                        jobscheduler.StartTask(m_TaskSettings.TaskName);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TakeSnapshot", "OkButton_Click", ex.Message);
                    }
                    finally
                    {
                        jobscheduler = null;
                    }
                }
                else
                {
                    // Without a scheduled task, the job runner executable from the application's
                    // startup folder is launched directly.
                    TaskManagerBase.RunTaskNow = true;

                    if (TaskManagerBase.RunTaskNow == true)
                    {
                        try
                        {
                            Process jobRunnerProcess = new Process();
                            // EnableRaisingEvents must be set for Exited to fire, which is how the
                            // runtime monitor learns that the process ended.
                            jobRunnerProcess.EnableRaisingEvents = true;
                            jobRunnerProcess.Exited += new EventHandler(_taskRunTimManager.TaskRunnerProcess_Exited);
                            jobRunnerProcess.StartInfo.FileName = System.Windows.Forms.Application.StartupPath + @"\DockitSPMgrJob.exe";
                            string commonArgs = @"/noprompt";
                            // A null name becomes empty and embedded quotes are escaped, so a name
                            // such as Weekly "A" is passed as Weekly \"A\" inside the quoted
                            // argument.
                            string quotedTaskName = (m_TaskSettings.TaskName ?? string.Empty).Replace("\"", "\\\"");
                            jobRunnerProcess.StartInfo.Arguments = "\"" + quotedTaskName + "\" " + commonArgs + "\"";
                            jobRunnerProcess.StartInfo.Verb = "Open";
                            jobRunnerProcess.Start();
                            // The process is registered with the monitor only after Start
                            // succeeds; any launch exception is swallowed without logging.
                            _taskRunTimManager.AddTaskToRunningList(m_TaskSettings.TaskName, jobRunnerProcess);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            #endregion
        }
        /// <summary>
        /// A full snapshot stores ApplyCustomization false and Settings "Full". Otherwise Settings
        /// is the schema root's header followed by the nodes GetAllCheckedNodes adds, joined by
        /// commas; a root "Site" with "Lists" and "Users" added gives "Site,Lists,Users". Any
        /// exception is logged and leaves the fields as far as they were set.
        /// </summary>
        public void Save(SnapShotSettings snapshotSettings)
        {

            try
            {
                List<String> selectedNodes = new List<string>();
                if (snapshotSettings.rbFullSnapShot.IsChecked.Value)
                {
                    m_TaskSettings.InventoryCustomization.ApplyCustomization = false;
                }
                else
                {
                    m_TaskSettings.InventoryCustomization.ApplyCustomization = true;
                }
                #region Inventory Customization
                if (snapshotSettings.rbFullSnapShot.IsChecked.Value)
                {
                    selectedNodes.Add("Full");
                }
                else
                {
                    var root = snapshotSettings.tvSchema.Items[0] as Pelvera.SPInsight.Models.TreeViewModel;
                    selectedNodes.Add(root.Header);
                    snapshotSettings.GetAllCheckedNodes(ref selectedNodes, root);
                }
                m_TaskSettings.InventoryCustomization.Settings = string.Join(",", selectedNodes);
                #endregion
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TakeSnapShot", "Save", ex.Message);
            }

        }
        /// <summary>
        /// Only task type "T101" is handled. It creates the explorer, shares this frame's
        /// NavigationService through the static Navigator so other pages can drive it, and shows
        /// the explorer. Any other type leaves the explorer unset and the frame unchanged.
        /// </summary>
        private void SetTaskContent()
        {
            string taskType;
            taskType = m_TaskSettings.TaskType;

            switch (taskType)
            {

                case "T101":

                    _dlgFecthChildData = new TakeSnapShotExplorer(this);
                    Navigator.NavigationService = this.frmWizard.NavigationService;
                    this.frmWizard.Navigate(_dlgFecthChildData);
                    break;
               
            }
        }


        private void thisTakeSnapshot_Loaded(object sender, RoutedEventArgs e)
        {

        }

        #endregion
    }
}
