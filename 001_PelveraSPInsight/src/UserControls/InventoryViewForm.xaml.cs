/*
 * Shows the inventory of a SharePoint snapshot job as a tree. Rows for each job are read from the
 * SharePointContext database, turned into TreeViewItemData nodes and added to the Collection bound
 * to an InventoryViewerTreeView hosted in treeViewGrid. The control is built either with ready
 * InventorySettings and TaskSettings, or with the MainWindow; in the second case the Loaded
 * handler first reads the job id and task settings from the folder of the selected snapshot tab.
 * Both non-default constructors hook Loaded, which runs the work on a pool thread, passes every UI
 * and Collection change through the Dispatcher, and hides the progress panel once LoadData
 * returns.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.UI;
using System.Data.Entity.Core.Objects;
using System.Windows.Controls;
using System.Xml;
using System.Xml.XPath;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for InventoryViewForm.xaml
    /// </summary>
    public partial class InventoryViewForm : UserControl, IDisposable
    {
        /// <summary>
        /// One entry per job to load, walked in order by LoadData; the Loaded handler appends one
        /// built from TaskHistory.xml when the control was created with the MainWindow.
        /// </summary>
        public List<InventorySettings> _settings = new List<InventorySettings>();
        public int? jobId;
        public DBConnectionString connection = new DBConnectionString();
        /// <summary>
        /// These lists are never cleared, so they keep growing with every setting LoadData handles.
        /// _siteCollection, _web and _list are filled there, and later lookups filter on JobId to
        /// pick out one job's rows.
        /// </summary>
        public List<WebApplication> _webApplication = new List<WebApplication>();
        public List<SiteCollection> _siteCollection = new List<SiteCollection>();
        public List<Web> _web = new List<Web>();
        public List<List> _list = new List<List>();
        public List<Farm> _farm = new List<Farm>();

        /// <summary>
        /// Allows to specifies the type of information needs to be holded.
        /// </summary>
        public ObservableCollection<TreeViewItemData> Collection
        {
            set
            {
                SetValue(_childrenProperty, value);

            }
            get
            {
                return (ObservableCollection<TreeViewItemData>)GetValue(_childrenProperty);
            }
        }

        /// <summary>
        /// Collection is backed by this dependency property, so it may only be read or set on the
        /// UI thread; LoadData and the Loaded handler touch it only inside Dispatcher calls.
        /// </summary>
        public static readonly DependencyProperty _childrenProperty = System.Windows.DependencyProperty.Register("Collection", typeof(ObservableCollection<TreeViewItemData>), typeof(TreeViewItemData));


        private ProcessStatusUpdater progressStatusUpdater;
        /// <summary>
        /// Created in the settings constructor or in the Loaded handler; LoadData runs all its
        /// queries against it.
        /// </summary>
        public SharePointContext db;
        public MainWindow _mainWindow;
        public TaskSettings tasksettings;
        public InventoryViewerTreeView inventoryTreeViewUserControl;

        public InventoryViewForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Defers all setup to UserControl_Loaded, which reads the snapshot from the MainWindow's
        /// selected tab.
        /// </summary>
        public InventoryViewForm(MainWindow mainWindow)
        {
            InitializeComponent();
            _mainWindow = mainWindow;
            this.Loaded += UserControl_Loaded;

        }
        /// <summary>
        /// Sets up the database, tree view and bound Collection at once. _mainWindow stays null, so
        /// Loaded skips the XML reading and only runs LoadData.
        /// </summary>
        public InventoryViewForm(List<InventorySettings> inventorySettings, TaskSettings temptaskSettings)
        {
            this.InitializeComponent();
            _settings = inventorySettings;
            tasksettings = temptaskSettings;
            db = new SharePointContext(connection.GetConnectionString());

            inventoryTreeViewUserControl = new InventoryViewerTreeView(this, db);
            // Clearing before the insert leaves this tree view as the only child at index 0.
            treeViewGrid.Children.Clear();
            treeViewGrid.Children.Insert(0, inventoryTreeViewUserControl);
            Collection = new ObservableCollection<TreeViewItemData>();
            // Binding the tree to Collection means nodes added later in LoadData appear without
            // further calls.
            inventoryTreeViewUserControl.treeView.ItemsSource = Collection;

            this.Loaded += UserControl_Loaded;
            listViewGridControl.Visibility = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// For each setting, fetches that job's site collections, webs and lists without change
        /// tracking on the calling thread, then builds the tree on the UI thread according to
        /// setting.Scope. Scope 3 shows every list of the job, scope 2 shows the one web whose ID
        /// matches tasksettings.SourceSite.WebId, and other scopes add nothing.
        /// </summary>
        public async Task LoadData()
        {
            try
            {
                foreach (var setting in _settings)
                {
                    List<string> datatypes = new List<string>();
                    datatypes.AddRange(tasksettings.InventoryCustomization.Settings.Split(','));

                    // This is the same list object as _siteCollection, so the AddRange below fills
                    // the field.
                    List<SiteCollection> sitecollection = _siteCollection;
                    sitecollection.AddRange(await db.SiteCollections.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    _web.AddRange(await db.Webs.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    _list.AddRange(await db.Lists.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    // Collection and sPListView belong to the UI thread, so node building is
                    // posted to the Dispatcher.
                    await this.Dispatcher.BeginInvoke(new Action(async delegate
                    {
                        if (setting.Scope == 3)
                        {
                            // Because this clears on every setting, the tree ends up holding only
                            // the nodes of the last setting handled by either scope branch.
                            Collection.Clear();
                            // _list holds the rows of every job loaded so far, hence the JobId
                            // filter.
                            var data = _list.Where(list => list.JobId == setting.UniqueId).ToList();
                            if (data.Count() > 0)
                            {
                                foreach (var result in data)
                                {
                                    TreeViewItemData childNode = new TreeViewItemData();
                                    childNode.JobId = result.JobId;
                                    childNode.UniqueId = result.uniqueId;
                                    childNode.Image = "/Images/itgen.png";
                                    childNode.NodeType = SPTreeNodeType.List;
                                    // setting.Version is cast straight to SPVersionFamily; the
                                    // Loaded handler always stores 1.
                                    childNode.Family = (SPVersionFamily)setting.Version;
                                    childNode.Selected = true;
                                    childNode.Text = result.Title;
                                    childNode.Title = result.Title;
                                    childNode.IsContainer = false;
                                    childNode.Expand = true;
                                    childNode.Children = new ObservableCollection<TreeViewItemData>();
                                    // AddListNode gets both the node and its list row and is
                                    // awaited before the node is added to Collection.
                                    await inventoryTreeViewUserControl.AddListNode(childNode, result);
                                    Collection.Add(childNode);
                                }
                                sPListView.Visibility = Visibility.Visible;
                            }
                            else if (Collection.Count > 0)
                                sPListView.Visibility = Visibility.Visible;
                            else
                                sPListView.Visibility = Visibility.Collapsed;
                        }
                        else if (setting.Scope == 2)
                        {
                            Collection.Clear();
                            string currentWebID = "";
                            if (tasksettings != null) currentWebID = tasksettings.SourceSite.WebId;
                            // An empty WebId leaves the tree empty after the Clear above and
                            // leaves sPListView's visibility as it was.
                            if (currentWebID != "")
                            {
                                // Matches on both job and web ID, since _web spans all jobs.
                                // Collection is empty right after the Clear, so a missing web
                                // collapses sPListView.
                                Web web = _web.Where(m => m.JobId == setting.UniqueId && m.ID == currentWebID).FirstOrDefault();
                                if (web != null)
                                {
                                    TreeViewItemData node = new TreeViewItemData();
                                    node.JobId = web.JobId;
                                    node.UniqueId = web.uniqueId;
                                    node.NodeType = SPTreeNodeType.Site;
                                    node.Title = web.Title;
                                    node.Text = web.Title;
                                    node.Family = (SPVersionFamily)setting.Version;
                                    node.Image = "../Images/SharePointFoundation16.png";
                                    node.Tag = web.uniqueId;
                                    node.IsContainer = false;
                                    node.Selected = true;
                                    node.Children = new ObservableCollection<TreeViewItemData>();
                                    await inventoryTreeViewUserControl.AddWebNode(node, web);
                                    node.Expand = true;
                                    Collection.Add(node);
                                    sPListView.Visibility = Visibility.Visible;
                                }
                                else if (Collection.Count <= 0)
                                    sPListView.Visibility = Visibility.Collapsed;
                                else
                                    sPListView.Visibility = Visibility.Visible;
                            }
                        }
                    }));
                }
            }
            catch (Exception ex) { }
        }

        /// <summary>
        /// Reads the selected snapshot's settings and loads its inventory data in a separate thread.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribing first makes the load run only once, even if the control is unloaded
            // and loaded again.
            this.Loaded -= UserControl_Loaded;
            // Task.Run moves the work off the UI thread. Each UI change below goes back through
            // Dispatcher.BeginInvoke, and awaiting each operation keeps the steps in order.
            Task.Run(async () =>
        {
            try
            {
                await this.Dispatcher.BeginInvoke(new Action(delegate
                {
                    listViewGridControl.Visibility = Visibility.Collapsed;
                    progressPanel.Visibility = Visibility.Visible;
                }));
                // Only the MainWindow constructor sets _mainWindow; the settings constructor has
                // already done the setup below.
                if (_mainWindow != null)
                {
                    await this.Dispatcher.BeginInvoke(new Action(delegate
                    {
                        try
                        {
                            db = new SharePointContext(connection.GetConnectionString());
                            inventoryTreeViewUserControl = new InventoryViewerTreeView(this);
                            treeViewGrid.Children.Insert(0, inventoryTreeViewUserControl);
                            Collection = new ObservableCollection<TreeViewItemData>();
                            inventoryTreeViewUserControl.treeView.ItemsSource = Collection;
                            // The selected tab's Tag serves as the snapshot folder path, which
                            // holds TaskHistory.xml and settings\Details.XML.
                            SnapShotViewModel currentUIMode = _mainWindow.UITabs.SelectedItem as SnapShotViewModel;

                            this.Cursor = Cursors.Wait;

                            string path = currentUIMode.Tag + "\\TaskHistory.xml";
                            XPathDocument doc;
                            // With DTD processing prohibited and no resolver, the reader does not
                            // fetch external DTDs or entities.
                            using (XmlReader reader = XmlReader.Create(path, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                            {
                                doc = new XPathDocument(reader);
                            }
                            XPathNavigator nav = doc.CreateNavigator();
                            string filePath = currentUIMode.Tag + "\\settings\\Details.XML";
                            tasksettings = XmlSerializationManager<TaskSettings>.Deserialize(filePath);

                            if (tasksettings != null)
                            {
                                tasksettings.TaskSettingsPath = currentUIMode.Tag + "\\settings\\";
                                tasksettings.Read();
                            }

                            // The JobId attribute of TaskHistory becomes UniqueId, the key
                            // LoadData matches against each row's JobId. The times and remarks are
                            // stamps of the current moment, and Version is fixed at 1. If
                            // tasksettings is null, reading SourceSite here throws and the catch
                            // below resets the UI.
                            _settings.Add(new InventorySettings
                                {
                                    UniqueId = Convert.ToInt32(nav.SelectSingleNode("//TaskHistory/@JobId").Value),
                                    TaskName = currentUIMode.TaskName,
                                    TaskStarted = DateTime.Now,
                                    TaskEnded = DateTime.Now.ToString(),
                                    TaskElapsed = DateTime.Now.ToString(),
                                    Scope = tasksettings.SourceSite.Scope,
                                    Remarks = DateTime.Now.ToString(),
                                    Version = 1,
                                    Settings = tasksettings.InventoryCustomization.Settings.ToString(),
                                });
                        }
                        catch (Exception ex)
                        {
                            // A failure here does not stop LoadData from running afterwards with
                            // whatever _settings already holds; the final Dispatcher call resets
                            // the UI again.
                            progressPanel.Visibility = Visibility.Collapsed;
                            listViewGridControl.Visibility = Visibility.Visible;
                            this.Cursor = Cursors.Arrow;
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserControl_Loaded", "UserControl_Loaded()", ex);
                        }
                    }));
                }
                // LoadData's queries run on this pool thread, while its UI work is posted back to
                // the Dispatcher.
                await LoadData();
            }
            catch (Exception ex)
            {

                ErrorLog.ActiveErrorLogWriter.WriteToLog("UserControl_Loaded", "UserControl_Loaded()", ex);
            }

            // This runs whether or not loading failed, since the outer catch does not rethrow.
            await this.Dispatcher.BeginInvoke(new Action(delegate
            {
                this.Cursor = Cursors.Arrow;
                progressPanel.Visibility = Visibility.Collapsed;
                listViewGridControl.Visibility = Visibility.Visible;
            }));
        });
        }
        void DataContext_Changed(object sender, DependencyPropertyChangedEventArgs e)
        {

        }

        public void Dispose()
        {

        }

        private void sPListView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Re-run on every resize so the columns keep filling the view.
            SetlstSPContentViewColumnWidth();
        }

        /// <summary>
        /// Splits sPListView's current width evenly across all GridView columns; for example, 600
        /// pixels over 4 columns gives each column 150. A width of 0, as before the first layout
        /// pass, leaves the columns untouched.
        /// </summary>
        private void SetlstSPContentViewColumnWidth()
        {
            try
            {
                GridView gridView = sPGridView;
                double width = sPListView.ActualWidth;
                if (width > 0d)
                {
                    for (int i = 0; i < gridView.Columns.Count; i++)
                    {
                        gridView.Columns[i].Width = width / gridView.Columns.Count;
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged here, not the full exception as in
                // UserControl_Loaded.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }
    }

}
