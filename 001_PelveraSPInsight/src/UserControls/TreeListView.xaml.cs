/*
 * Hosts two Windows Forms grids inside a WPF control: a tree grid filled by a CompareTracker and a
 * details grid that shows the comparison data of the chosen tree row. The constructors that take
 * settings build the tracker, the image list and the database context, then defer Load until the
 * control's first Loaded event. Load asks the tracker to fill the tree, styles both grids, and
 * wires selection and mouse-click handlers that call LoadDetails. LoadDetails reads the row's Tag
 * as a list of ComparisonDetails and hands it to the ShowData overload that takes that list.
 * ShowData with a node type instead rebuilds the change-type filter from the live-compare form's
 * check boxes before asking the tracker to redraw.
 */
using System;
using System.Windows;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core.Models; 
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;
using System.Drawing;
using System.Linq;
using DataGridViewColumn = System.Windows.Forms.DataGridViewColumn;
using DataGridViewRow = System.Windows.Forms.DataGridViewRow;
using DataGridView = System.Windows.Forms.DataGridView;
using Pelvera.SPInsight.Core.Compare;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Xml.Linq;
using Pelvera.SPInsight.Core.Common;
using System.Windows.Forms.Integration;

namespace Pelvera.SPInsight.UserControls
{
    public partial class TreeListView : UserControl, IDisposable
    {
        #region Global Variables

        /// <summary>
        /// Settings passed to CompareTracker; the constructors that take a list replace this empty
        /// default.
        /// </summary>
        List<InventorySettings> inventorySettings = new List<InventorySettings>();
        public DBConnectionString connection = new DBConnectionString();
        /// <summary>
        /// Taken from imageList13 of the ImageListForm held in imageListForm and passed to the
        /// tracker for its tree icons.
        /// </summary>
        private System.Windows.Forms.ImageList _ImageList;
        private ImageListForm imageListForm;
        /// <summary>
        /// Set only by constructors that run Application.Current.MainWindow or a given MainWindow
        /// through "as Home", so it is null whenever that window is not a Home.
        /// </summary>
        Home homeWindow;
        /// <summary>
        /// Set only by the constructor that takes a LiveCompare; ShowData reads its check boxes.
        /// </summary>
        internal LiveCompare _liveCompareForm;
        public SharePointContext db;
        public CompareTracker _trackerBase;
        /// <summary>
        /// Rebuilt on each ShowData call from four check boxes; it holds one entry per checked box,
        /// in the order Column, Property, Workflow, ExistsUnExists.
        /// </summary>
        public List<ShowTrackChangesType> _trackChangesType = new List<ShowTrackChangesType>();
        private bool _isUserRunning;
        /// <summary>
        /// Bold copy of the details grid's font, made in the constructors once that grid exists.
        /// </summary>
        private Font _headerfont;

        #region Layout Elements

        internal DockPanel dockMain;
        internal DockPanel grdInventoryStatus;
        internal Grid grdMain;
        internal Grid grdTree;
        // The names the hub, the main window and the schedule page use for the tree panel.
        internal Grid treeViewGrid { get { return grdTree; } }
        internal Grid treeGridViewControlPart { get { return grdTree; } }
        internal Grid treeColumnContainer { get { return grdTree; } }
        internal Grid grdDetails;
        internal DockPanel dockContainer;
        internal Advanced.SplitContainer splitContainer;
        internal WindowsFormsHost treeGridHost;
        internal Advanced.TreeGridView ContainerTreeGridView;
        internal WindowsFormsHost detailsGridHost;
        internal DataGridView ContainerDetailsGridView;
        internal DockPanel grdLableDetails;
        internal TextBlock txtLableDetails;

        #endregion

        #region Property Selection Variables

        /// <summary>
        /// One list of property names per kind of site or list object; each starts empty.
        /// </summary>
        public List<string> selectedSiteProperties = new List<string>();
        public List<string> selectedSiteCollectionSettingsProperties = new List<string>();
        public List<string> selectedSiteFeaturesProperties = new List<string>();
        public List<string> selectedSiteColumnsProperties = new List<string>();
        public List<string> selectedGroupsProperties = new List<string>();
        public List<string> selectedSiteWorkflowProperties = new List<string>();
        public List<string> selectedSiteContentTypeProperties = new List<string>();
        public List<string> selectedSiteUsersProperties = new List<string>();
        public List<string> selectedSiteTemplateProperties = new List<string>();
        public List<string> selectedListTemplateProperties = new List<string>();
        public List<string> selectedSitePermissionsProperties = new List<string>();
        public List<string> selectedSiteWebPartsProperties = new List<string>();
        public List<string> selectedSitePagesProperties = new List<string>();
        public List<string> selectedSitePermissionLevelsProperties = new List<string>();
        public List<string> selectedListProperties = new List<string>();
        public List<string> selectedListContentTypeProprties = new List<string>();
        public List<string> selectedListEventRecieversProperties = new List<string>();
        public List<string> selectedListColumns = new List<string>();
        public List<string> selectedListForms = new List<string>();
        public List<string> selectedListUserCustomActions = new List<string>();
        public List<string> selectedListViews = new List<string>();
        public List<string> selectedListWorkflowAssociationProperties = new List<string>();
        public List<string> selectedListPermissions = new List<string>();
        public List<string> selectedListContentMetadataProperties = new List<string>();
        public List<string> selectedListWebParts = new List<string>();

        #endregion

        #endregion

        /// <summary>
        /// Denotes the TreeListView Constructor
        /// </summary>
        public TreeListView()
        {
            // Only builds the layout: no tracker, database context or Loaded handler is set up
            // here, so Load is not run automatically and _trackerBase stays null.
            InitializeComponent();
        }

        /// <summary>
        /// Denotes the TreeListView Constructor
        /// </summary>
        /// <param name="inventorySettings">InventorySettings</param>
        public TreeListView(List<InventorySettings> inventorySettings)
        {
            // Runs before the lines below, which read ContainerDetailsGridView and
            // ContainerTreeGridView, so those grids must be set by this point.
            InitializeComponent();
            this.inventorySettings = inventorySettings;
            _headerfont = new Font(ContainerDetailsGridView.Font, System.Drawing.FontStyle.Bold);
            homeWindow = Application.Current.MainWindow as Home;
            imageListForm = new ImageListForm();
            _ImageList = imageListForm.imageList13;
            // The tracker gets the tree grid and this control, so it fills the tree that the
            // selection handlers later read.
            _trackerBase = new CompareTracker(this.inventorySettings, ContainerTreeGridView, _ImageList, this);
            db = new SharePointContext(connection.GetConnectionString());
            // Load waits for Loaded, so the tracker fills the grid only once the control is in the
            // visual tree.
            this.Loaded += new RoutedEventHandler(TreeListView_Loaded);
        }

        /// <summary>
        /// Denotes the TreeListView Constructor
        /// </summary>
        /// <param name="inventorySettings">InventorySettings</param>
        /// <param name="mainWindow">MainWindow</param>
        public TreeListView(List<InventorySettings> inventorySettings, MainWindow mainWindow) : this(inventorySettings)
        {
            // Runs after the chained constructor has set homeWindow from
            // Application.Current.MainWindow, and replaces it with the given window; the result is
            // null if that window is not a Home.
            homeWindow = mainWindow as Home;
        }

        /// <summary>
        /// Denotes the TreeListView Constructor
        /// </summary>
        /// <param name="inventorySettings">InventorySettings</param>
        public TreeListView(List<InventorySettings> inventorySettings, LiveCompare liveCompare)
        {
            // Same setup as the settings-only constructor, except that it stores the live-compare
            // form and leaves homeWindow unset.
            InitializeComponent();
            this.inventorySettings = inventorySettings;
            _headerfont = new Font(ContainerDetailsGridView.Font, System.Drawing.FontStyle.Bold);
            _liveCompareForm = liveCompare;
            imageListForm = new ImageListForm();
            _ImageList = imageListForm.imageList13;
            _trackerBase = new CompareTracker(this.inventorySettings, ContainerTreeGridView, _ImageList, this);
            db = new SharePointContext(connection.GetConnectionString());
            this.Loaded += new RoutedEventHandler(TreeListView_Loaded);
        }

        public void Load()
        {
            // Swaps the status panel for the details label before the tree is filled.
            grdInventoryStatus.Visibility = Visibility.Collapsed;
            grdLableDetails.Visibility = Visibility.Visible;

            // The tracker fills ContainerTreeGridView; the handlers below are wired afterwards.
            _trackerBase.LoadInventory();
            ContainerTreeGridView.DefaultCellStyle.SelectionBackColor = Color.FromArgb(43, 87, 154);
            ContainerDetailsGridView.DefaultCellStyle.SelectionBackColor = Color.FromArgb(43, 87, 154);
            ContainerTreeGridView.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 245, 245);
            // Calling Load more than once adds these handlers again, and LoadDetails then runs
            // once per subscription for each event.
            ContainerTreeGridView.SelectionChanged += new EventHandler(ContainerTreeGridView_SelectionChanged);
            ContainerTreeGridView.MouseClick += new System.Windows.Forms.MouseEventHandler(ContainerTreeGridView_MouseClick);
        }

        /// <summary>
        /// Refreshes the details even when a click does not change the selection, which
        /// SelectionChanged alone would miss.
        /// </summary>
        private void ContainerTreeGridView_MouseClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            LoadDetails();
        }

        private void TreeListView_Loaded(object sender, RoutedEventArgs e)
        {
            Load();
            // Removing the handler after the first call keeps Load to one run even if the control
            // is loaded again; delegate equality by method and target lets the new delegate match
            // the one added.
            this.Loaded -= new RoutedEventHandler(TreeListView_Loaded);
        }

        private void TreeListView_Unloaded(object sender, RoutedEventArgs e)
        {
        }

        private void ClearRowHighlight_Click(object sender, RoutedEventArgs e)
        {
            ResetRowProperties(ContainerTreeGridView);
        }
  
        /// <summary>
        /// Sets every cell of every row back to black text on white, so the work grows with rows
        /// times columns.
        /// </summary>
        private void ResetRowProperties(DataGridView container)
        {
            foreach (DataGridViewRow obj in container.Rows)
            {
                for (int i = 0; i < container.Columns.Count; i++)
                {
                    obj.Cells[i].Style.ForeColor = System.Drawing.Color.Black;
                    obj.Cells[i].Style.BackColor = System.Drawing.Color.White;
                }
            }
        }

        /// <summary>
        /// Clears the filter list first, then adds one entry per checked box; for example, with
        /// only Column and Exists checked the list becomes Column then ExistsUnExists. Reading
        /// IsChecked.Value throws if a box is in its indeterminate (null) state, and that exception
        /// is logged by the catch below rather than passed on.
        /// </summary>
        public void ShowData(SPTreeNodeType type, Boolean isPropertyChanged)
        {
            try
            {
                _trackChangesType.Clear();

                if (_liveCompareForm.CompareSettingsControl.xshowColumn.IsChecked.Value)
                    _trackChangesType.Add(ShowTrackChangesType.Column);
                else
                {
                    if (_trackChangesType.Contains(ShowTrackChangesType.Column))
                        _trackChangesType.Remove(ShowTrackChangesType.Column);
                }

                if (_liveCompareForm.CompareSettingsControl.xshowProperty.IsChecked.Value)
                    _trackChangesType.Add(ShowTrackChangesType.Property);
                else
                {
                    if (_trackChangesType.Contains(ShowTrackChangesType.Property))
                        _trackChangesType.Remove(ShowTrackChangesType.Property);
                }

                if (_liveCompareForm.CompareSettingsControl.xshowWorkflow.IsChecked.Value)
                    _trackChangesType.Add(ShowTrackChangesType.Workflow);
                else
                {
                    if (_trackChangesType.Contains(ShowTrackChangesType.Workflow))
                        _trackChangesType.Remove(ShowTrackChangesType.Workflow);
                }

                if (_liveCompareForm.CompareSettingsControl.xshowExists.IsChecked.Value)
                    _trackChangesType.Add(ShowTrackChangesType.ExistsUnExists);
                else
                {
                    if (_trackChangesType.Contains(ShowTrackChangesType.ExistsUnExists))
                        _trackChangesType.Remove(ShowTrackChangesType.ExistsUnExists);
                }

                // Redraws the tree for the given node type once the filter list is complete.
                _trackerBase.ShowTracker(type, false);
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "ShowData()", exception);
            }
        }

        /// <summary>
        /// Shows the details grid first, then hides it again when the clicked row carries no
        /// comparison data.
        /// </summary>
        private void ContainerTreeGridView_CellClick(object sender, System.Windows.Forms.DataGridViewCellEventArgs e)
        {
            try
            {
                ContainerDetailsGridView.Visible = true;

                // A row index of -1 is the column header row, which has no data, so it is skipped.
                if (e.RowIndex != -1)
                {
                    DataGridViewRow treeDataGridViewRow = ContainerTreeGridView.Rows[e.RowIndex];

                    // The cast throws if the Tag holds some other type; the catch logs it and
                    // leaves the details grid visible.
                    List<ComparisonDetails> comparisonDetails = (List<ComparisonDetails>)treeDataGridViewRow.Tag;

                    if (comparisonDetails != null && comparisonDetails.Count > 0)
                    {
                        ShowData(comparisonDetails);
                    }
                    else
                        ContainerDetailsGridView.Visible = false;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "ContainerTreeGridView_CellContentClick", ex);
            }
        }

        private void ContainerTreeGridView_SelectionChanged(object sender, EventArgs e)
        {
            LoadDetails();
        }

        /// <summary>
        /// Shows the details grid, then fills it from the first selected tree row, or hides it when
        /// that row's Tag is null or an empty list. When the calling thread does not own a grid,
        /// each part is sent through BeginInvoke, so that part runs later on the grid's thread and
        /// this method returns before it is done.
        /// </summary>
        public void LoadDetails()
        {
            try
            {
                if (ContainerDetailsGridView.InvokeRequired)
                {
                    ContainerDetailsGridView.BeginInvoke((System.Windows.Forms.MethodInvoker)delegate ()
                    {
                        ContainerDetailsGridView.Visible = true;
                    });
                }
                else
                    ContainerDetailsGridView.Visible = true;

                // This branch repeats the direct selected-row check below, but runs it on the tree
                // grid's thread.
                if (ContainerTreeGridView.InvokeRequired)
                {
                    ContainerTreeGridView.BeginInvoke((System.Windows.Forms.MethodInvoker)delegate ()
                    {
                        if (ContainerTreeGridView.SelectedRows.Count > 0)
                        {
                            DataGridViewRow treeDataGridViewRow = ContainerTreeGridView.SelectedRows[0];

                            List<ComparisonDetails> comparisonDetails = (List<ComparisonDetails>)treeDataGridViewRow.Tag;

                            if (comparisonDetails != null && comparisonDetails.Count > 0)
                            {
                                ShowData(comparisonDetails);
                            }
                            else
                                ContainerDetailsGridView.Visible = false;
                        }
                        else
                        {
                            ContainerDetailsGridView.Visible = false;
                        }
                    });
                }
                else
                {
                    if (ContainerTreeGridView.SelectedRows.Count > 0)
                    {
                        DataGridViewRow treeDataGridViewRow = ContainerTreeGridView.SelectedRows[0];

                        List<ComparisonDetails> comparisonDetails = (List<ComparisonDetails>)treeDataGridViewRow.Tag;

                        if (comparisonDetails != null && comparisonDetails.Count > 0)
                        {
                            ShowData(comparisonDetails);
                        }
                        else
                            ContainerDetailsGridView.Visible = false;
                    }
                    else
                    {
                        // With no selection and more than one row, the row at index 1, the second
                        // row, is tried in place of a selected one.
                        if (ContainerTreeGridView.Rows.Count > 1)
                        {
                            DataGridViewRow treeDataGridViewRow = ContainerTreeGridView.Rows[1];

                            List<ComparisonDetails> comparisonDetails = (List<ComparisonDetails>)treeDataGridViewRow.Tag;

                            if (comparisonDetails != null && comparisonDetails.Count > 0)
                            {
                                ShowData(comparisonDetails);
                            }
                            else
                                ContainerDetailsGridView.Visible = false;
                        }
                        ContainerDetailsGridView.Visible = false;
                    }
                        
                }
            }
            catch (Exception ex)
            {
                // Every failure here is logged and swallowed, so the caller gets no exception and
                // the grids keep whatever state they reached.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "ContainerTreeGridView_SelectionChanged", ex);
            }
        }


    }
}
