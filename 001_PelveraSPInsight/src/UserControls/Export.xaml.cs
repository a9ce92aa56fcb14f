/*
 * Shows a window where the user picks a folder and a file-name template, then writes one or more
 * .xlsx workbooks through XlsxExporter or ReportResultDetails. Each constructor fills a different
 * group of fields, and Export_Click later reads _exportType to choose the branch that uses them.
 * Control_Loaded fills default values, Export_Click checks the input, expands the template into
 * ExcelSyncName and runs the export, and OpenFile_PreviewMouseDown opens the file at that same
 * path. ExportCompleted and TaskSetting build a label/value summary of a report from task settings
 * read from the job's history folder, choosing the task type from viewType.ReportCategory.
 */
using System;
using System.IO;
using System.Data.SqlClient;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Collections.Generic;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;

using System.Diagnostics;

using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using System.Web.UI;

using System.Linq;
using System.CodeDom.Compiler;
using System.Threading;
using System.Data.Entity.Core.Metadata.Edm;
using System.Security.Policy;
using System.Security;
using System.Windows.Forms.VisualStyles;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;
using System.Data.Entity.Core.Mapping;
using System.Text.RegularExpressions;
using System.Resources;
using System.Data.Entity.Infrastructure;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for Export.xaml
    /// </summary>

    public partial class Export : Window
    {
        
        /// <summary>
        /// Full path of the workbook, built by Export_Click from the location box and the expanded
        /// file name, and read by OpenFile_PreviewMouseDown; it stays null until an export gets
        /// past validation.
        /// </summary>
        private string ExcelSyncName;
        /// <summary>
        /// Report or task name: it replaces the ReportName token in the file-name template, makes
        /// Control_Loaded pre-fill that template when non-empty, and is passed to
        /// LiveCompareSettings, ReportResultDetails and TaskSetting.
        /// </summary>
        internal string exportReportName = "";
        /// <summary>
        /// When this list has entries in SPObject or TreeNode mode, Export_Click writes one
        /// workbook per entry into a timestamped subfolder instead of the single named file.
        /// </summary>
        public List<InventorySettings> _settings = new List<InventorySettings>();
        /// <summary>
        /// Node list handed to XlsxExporter for the LCResult and View comparison export.
        /// </summary>
        public List<SPTreeNodeInformation> _informations = new List<SPTreeNodeInformation>();
        /// <summary>
        /// Static cache behind CommonAppDataPath, shared by every instance of the window and filled
        /// on first read.
        /// </summary>
        static string commonAppDataFlder = string.Empty;
        /// <summary>
        /// Supplies the connection string given to each XlsxExporter constructor.
        /// </summary>
        DBConnectionString _dblink = new DBConnectionString();
        /// <summary>
        /// File name after token expansion with ".xlsx" appended; it is also the name shown in the
        /// overwrite prompt.
        /// </summary>
        internal string file1name = "";

        /// <summary>
        /// Export_Click declares a local with the same name, so the exports there run on that local
        /// dialog and not on this field.
        /// </summary>
        ProgressStatusDialog StatusDialog;
        private IntPtr windowHandle;
        private string exportFolder;

        string fileName;
        /// <summary>
        /// FileName_Click copies this value into the file-name box.
        /// </summary>
        public string FileName { get { return fileName; } set { fileName = value; } }
       
        
       /// <summary>
       /// Backing field for ReportName; the Report and ADReport branch looks up TaskSettings by
       /// this value, not by exportReportName.
       /// </summary>
       internal string ecg = "";
        /// <summary>
        /// taskName and exportReportName read and write the same field.
        /// </summary>
        internal string taskName { get { return exportReportName; } set { exportReportName = value; } }
        internal string ReportName { get { return ecg; } set { ecg = value; } }

        private delegate void FileNameHandler(string value);

        CancellationTokenSource ct;
        /// <summary>
        /// A new value is assigned each time the window loads.
        /// </summary>
        public Guid uniqueIdentifier;


        /// <summary>
        /// Gets common app data directory.
        /// </summary>
        public static string CommonAppDataPath
        {
            // On first use the cache takes TaskManagerBase.ExportFolderPath (Path.Combine with one
            // argument returns it unchanged); later changes to that path are not seen once the
            // cache is set.
            get
            {
                if (string.IsNullOrEmpty(commonAppDataFlder))
                    commonAppDataFlder = Path.Combine(TaskManagerBase.ExportFolderPath);

                // Runs on every read, so callers always get a folder that exists at the time of
                // the call.
                if (!Directory.Exists(commonAppDataFlder))
                    Directory.CreateDirectory(commonAppDataFlder);

                return commonAppDataFlder;
            }
        }

        /// <summary>
        /// Initializes a new instance of the Export class.
        /// </summary>
        public Export()
        {
            // Sets no mode, so _exportType keeps its enum default and Export_Click's switch uses
            // whatever branch that default matches.
            InitializeComponent();
        }
        /// <summary>
        /// Sets the export type and the lastnode flag only; no job id or node is set here.
        /// </summary>
        public Export(ExportType _exportform, bool _lastnode)
        {
            InitializeComponent();
            _exportType = _exportform;
            lastnode = _lastnode;
        }

        /// <summary>
        /// Report and view constructor: reportName makes Control_Loaded pre-fill the template, and
        /// viewResult is needed by the Report and ADReport branch and by TaskSetting.
        /// </summary>
        public Export(ExportType _exportform, string reportName, int jobid, ViewResult viewResult)
        {
            InitializeComponent();
            exportReportName = reportName;
            _jobId = jobid;
            _exportType = _exportform;
            viewType = viewResult;          
        }
        /// <summary>
        /// Only the settings list is set; _exportType is left at its default, so which branch of
        /// Export_Click walks this list depends on that default value.
        /// </summary>
        public Export(List<InventorySettings> settings)
        {
            InitializeComponent();
            _settings = settings;
        }
        /// <summary>
        /// Sets the inputs for the comparison export: the node list, its node type and the export
        /// type.
        /// </summary>
        public Export(List<SPTreeNodeInformation> informations, SPTreeNodeType nodeType, ExportType exportType)
        {
            InitializeComponent();
            _informations = informations;
            _nodeType = nodeType;
            _exportType = exportType;
        }
        /// <summary>
        /// Single-node constructor; the nullable unique and parent ids go unchanged into the
        /// XlsxExporter built for the single-file SPObject or TreeNode export.
        /// </summary>
        public Export(SPTreeNodeType nodeType, int jobId, ExportType exportType, bool _Iscontainer, int? _uniqueId, int? _parentUniqueId)
        {
            InitializeComponent();
            _nodeType = nodeType;
            _jobId = jobId;
            _exportType = exportType;
            isContainer = _Iscontainer;
            uniqueId = _uniqueId;
            parentUniqueId = _parentUniqueId;
        }

        public string guid;
        public int selectedType;
        public string level;
        public int scope;
        /// <summary>
        /// Job number passed to XlsxExporter and ReportResultDetails, and used by TaskSetting to
        /// find the job's history folder.
        /// </summary>
        private int _jobId;


        /// <summary>
        /// Chooses the branch that Export_Click runs.
        /// </summary>
        public ExportType _exportType;
        public bool nodeHasChildren;
        /// <summary>
        /// Passed as the container flag to the single-node XlsxExporter.
        /// </summary>
        public bool isContainer;
        public int? uniqueId;
        public bool lastnode;


        public Pelvera.SPInsight.Core.SPTreeNodeType _nodeType;
        public int? parentUniqueId;

        /// <summary>
        /// View result set only by the report constructor; its QueryToExportData decides between
        /// ReportResultDetails and a direct SQL export, and its ReportCategory picks the task type
        /// in TaskSetting.
        /// </summary>
        private ViewResult viewType;


        #region Event Hanlders

        /// <summary>
        /// Checks run in a fixed order and each one returns early after writing its message into
        /// ExcelExportddl, so only the first failing check is reported.
        /// </summary>
        private async  void Export_Click(object sender, RoutedEventArgs e)
        {
               
                 // Hides any earlier message so it does not stay on screen during a new attempt.
                 ExcelExportddl.Visibility = Visibility.Hidden;
                // Blank text and the lone path characters are rejected before Directory.Exists,
                // because "." and "\" would resolve against the current or root directory and pass
                // that check.
                if (TxtExportLocation.Text.Trim() == "" || TxtExportLocation.Text.Trim() == @"\" || TxtExportLocation.Text.Trim() == "." || TxtExportLocation.Text.Trim() == "/")
                {
                    ExcelExportddl.Visibility = Visibility.Visible;
                    ExcelExportddl.Text = "Export Location is blank or invalid.";
                    return;
                }
                else if (!(Directory.Exists(TxtExportLocation.Text.Trim())))
                {
                    ExcelExportddl.Visibility = Visibility.Visible; ; ; ;
                    ExcelExportddl.Text = "Export Location is invalid.";
                    return;
                }
                else if ((TxtFileName.Text.TrimStart() == ""))
                {
                    ExcelExportddl.Visibility = Visibility.Visible;
                    ExcelExportddl.Text = "File Name is blank or invalid.";
                    return;
                }
                
                string myStr = TxtFileName.Text.TrimStart();
                // Any character outside letters, digits, whitespace and the listed symbols fails
                // the name; the hyphen and angle brackets are allowed so the default
                // "<ReportName>-<Timestamp>" template passes.
                Regex rgx = new Regex("[^a-zA-Z0-9\\s-><]");
                if (rgx.IsMatch(myStr))
                {
                    ExcelExportddl.Visibility = Visibility.Visible;
                    ExcelExportddl.Text = "File Name is blank or invalid.";
                    return;
                }
                // This connection string is used below by SharePointContext and by the direct
                // SqlConnection.
                DBConnectionString dbconnectionstring = new DBConnectionString();
                string dblink = dbconnectionstring.GetConnectionString();
                file1name = TxtFileName.Text.TrimStart();
                // Brackets are stripped before the tokens are replaced, so the bare words
                // ReportName and Timestamp are also substituted wherever they appear in the typed
                // name.
                file1name = file1name.Replace("<", "");
                file1name = file1name.Replace(">", "");
                // For example, "<ReportName>-<Timestamp>" with exportReportName "Sales" becomes "Sales-"
                // followed by the local time in yyyyMMdd-HHmmss form, such as
                // "Sales-20240101-093000".
                file1name = file1name.Replace("ReportName", exportReportName);
               file1name = file1name.Replace("Timestamp", DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                // Checked again after expansion: a template of only "<ReportName>" with an empty
                // report name expands to nothing.
                if ((file1name.TrimStart() == ""))
                {
                    ExcelExportddl.Visibility = Visibility.Visible; ; ; ;
                    ExcelExportddl.Text = "File Name is blank or invalid.";
                    return;
                }
                // The extension is always added, so a typed ".xlsx" is not allowed by the
                // character check and not needed.
                file1name = file1name + ".xlsx";
                ExcelSyncName = TxtExportLocation.Text + "\\" + file1name;

                // Answering No stops the export; Yes lets the exporter write to the same path.
                if (System.IO.File.Exists(ExcelSyncName))
                {
                    System.Windows.Forms.DialogResult dres = System.Windows.Forms.MessageBox.Show("A file with the name " + file1name + " already exists in the given path. Would you like to replace it?", "Dockit SharePoint Manager", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question);
                    if (dres == System.Windows.Forms.DialogResult.No)
                        return;
                }
                // A new dialog is created on each click and is used by every branch below.
                ProgressStatusDialog StatusDialog = new ProgressStatusDialog();

                switch (_exportType)
                {
                    case Pelvera.SPInsight.Core.Exporting.ExportType.SPObject:
                    case Pelvera.SPInsight.Core.Exporting.ExportType.TreeNode:

                        {
                            // A non-empty settings list takes priority over the single-node fields
                            // set by the other constructors.
                            if (_settings.Count >= 1)
                            {
                                if (!Directory.Exists(TxtExportLocation.Text.Trim()))
                                {
                                }
                                else
                                {
                                    // One subfolder per click, named by the local time, for
                                    // example "20240101T093000", so all workbooks of one run sit
                                    // together.
                                    string path = TxtExportLocation.Text + @"\" + DateTime.Now.ToString("yyyyMMddTHHmmss");
                                    if (!Directory.Exists(path))
                                        Directory.CreateDirectory(path);

                                    // One-based counter used only in the progress messages.
                                    int cnt = 1;

                                    foreach (var item in _settings)
                                    {                                        
                                        var stime = Convert.ToDateTime(item.TaskEnded);
                                        // Workbook name is the task name followed by its end time,
                                        // for example task "Inv" that ended at 09:30:00 on 1
                                        // January 2024 gives "Inv20240101T093000.xlsx".
                                        string excelname = path + @"\" + item.TaskName + stime.ToString("yyyyMMddTHHmmss") + ".xlsx";

                                        // Scope 0, 1 and 2 select node types None, OneView and
                                        // ListItem, with the container flag false, true and true;
                                        // any other scope writes no workbook, but the counter
                                        // still advances.
                                        if (item.Scope == 0)
                                        {
                                            using (var exp = new XlsxExporter(StatusDialog, _dblink.GetConnectionString(), excelname, item.UniqueId, SPTreeNodeType.None, ExportType.SPObject,default(int?), default(int?), false,false, Product.EvalType))
                                            {
                                                StatusDialog.Message("Export for Snapshot " + cnt + " has " + " Started " + " \n");
                                                // ShowDialog runs ExportExcel while the dialog is
                                                // open, and the Started and Completed messages go to
                                                // the same dialog.
                                                StatusDialog.ShowDialog(async () => { await exp.ExportExcel(); });
                                                StatusDialog.Message("Export for Snapshot " + cnt + " has " + " Completed " + " \n");
                                            }
                                        }
                                        if (item.Scope == 1)
                                        {
                                            using (var exp = new XlsxExporter(StatusDialog, _dblink.GetConnectionString(), excelname, item.UniqueId, SPTreeNodeType.OneView, ExportType.SPObject, default(int?), default(int?), true,false, Product.EvalType))
                                            {
                                                StatusDialog.Message("Export for " + " Snapshot " + cnt + " has " + " Started " + " \n");
                                                StatusDialog.ShowDialog(async () => { await exp.ExportExcel(); });
                                                StatusDialog.Message("Export for " + " Snapshot " + cnt + " has " + "Completed " + " \n");
                                            }
                                        }
                                        if (item.Scope == 2)
                                        {
                                            using (var exp = new XlsxExporter(StatusDialog, _dblink.GetConnectionString(), excelname, item.UniqueId, SPTreeNodeType.ListItem, ExportType.SPObject, default(int?), default(int?), true,false, Product.EvalType))
                                            {
                                                StatusDialog.Message("Export for " + "Snapshot " + cnt + " has "  + "Started " + " \n");
                                                StatusDialog.ShowDialog(async () => { await exp.ExportExcel(); });
                                                StatusDialog.Message("Export for " + "Snapshot" + cnt + "  has " + "Completed " + " \n");
                                            }
                                        }

                                        cnt++;

                                    }
                                }
                            }
                            else
                            {
                                
                                    // Single-workbook export to ExcelSyncName using the node, job
                                    // and ids set by the constructor.
                                    using (var exp = new XlsxExporter(StatusDialog, _dblink.GetConnectionString(), ExcelSyncName, _jobId, _nodeType, _exportType, uniqueId, parentUniqueId, isContainer, Product.EvalType))
                                    {
                                        StatusDialog.ShowDialog(async () => { await exp.ExportExcel(); });
                                    }
                                
                            }

                        }
                        break;

                    case Pelvera.SPInsight.Core.Exporting.ExportType.LCResult:
                    case Pelvera.SPInsight.Core.Exporting.ExportType.View:
                        {
                            // These stay NonEnterprise when no compare settings are found.
                            EvalTypeEnum Entity1licensetype = EvalTypeEnum.NonEnterprise;
                            EvalTypeEnum Entity2licensetype = EvalTypeEnum.NonEnterprise;
                            // Loads compare settings by report name with the fixed code "T301";
                            // the first two SiteDetails entries are read, so at least two must
                            // exist.
                            LiveCompareSettings lcSetting = LiveCompareSettings.CreateInstance(exportReportName, "T301");
                            if (lcSetting != null)
                            {
                                var entity1AgentName = lcSetting.SiteDetails[0].SourceAgent.AgentName;
                                var entity2AgentName = lcSetting.SiteDetails[1].SourceAgent.AgentName;
                                var entity1AgentPort = lcSetting.SiteDetails[0].SourceAgent.AgentPortNumber;
                                var entity2AgentPort = lcSetting.SiteDetails[1].SourceAgent.AgentPortNumber;

                                using (var db = new SharePointContext(dblink))
                                {
                                    // Each agent is matched by server name and port, and the first
                                    // matching row supplies the license type.
                                    var Entity1 = db.ProvisionAgents.Where(m => m.ServerName == entity1AgentName && m.Port == entity1AgentPort).FirstOrDefault();
                                    Entity1licensetype = (EvalTypeEnum)Entity1.LicenseType;

                                    var Entity2 = db.ProvisionAgents.Where(m => m.ServerName == entity2AgentName && m.Port == entity2AgentPort).FirstOrDefault();
                                    Entity2licensetype = (EvalTypeEnum)Entity2.LicenseType;

                                }
                            }
                            // Both license types are set on the exporter before CompareExcel runs.
                            using (var exp = new XlsxExporter(StatusDialog, _dblink.GetConnectionString(), ExcelSyncName, _informations, _nodeType, Product.EvalType))
                            {
                                exp.entity1AgentLicenseType = Entity1licensetype;
                                exp.entity2AgentLicenseType = Entity2licensetype;                             
                                StatusDialog.ShowDialog(async () => { await exp.CompareExcel(); });
                            }

                            break;
                        }
                    case Pelvera.SPInsight.Core.Exporting.ExportType.ADReport:
                    case Pelvera.SPInsight.Core.Exporting.ExportType.Report:
                        {
                            // Stays NonEnterprise when no task settings are found for ecg.
                            EvalTypeEnum Agentlicensetype = EvalTypeEnum.NonEnterprise;
                            TaskSettings taskSettings = TaskSettings.CreateInstance(ecg, "");
                            if (taskSettings != null)
                            {
                                var agentName = taskSettings.SourceAgent.AgentName;
                                var agentPortNumber = taskSettings.SourceAgent.AgentPortNumber;                             

                                using (var db = new SharePointContext(dblink))
                                {
                                    var Entity1 = db.ProvisionAgents.Where(m => m.ServerName == agentName && m.Port == agentPortNumber).FirstOrDefault();
                                    Agentlicensetype = (EvalTypeEnum)Entity1.LicenseType;                                    

                                }
                            }


                            // viewType is read here with no null check, so this branch needs the
                            // constructor that sets it; an empty query lets ReportResultDetails
                            // build the workbook, otherwise the stored SQL is run directly.
                            if (viewType.QueryToExportData == "")
                            {

                                ReportResultDetails reportResultDetails = new ReportResultDetails(exportReportName, _jobId, ExcelSyncName, viewType);
                                reportResultDetails.typeOfResult = ResultType.Export;
                                reportResultDetails.agentLicenseType = Agentlicensetype;
                                // Task name precedence: the query details' task name, then the
                                // target user's selected item, then reviewTaskName, then
                                // exportReportName.
                                if (viewType != null && viewType.QueryDetails != null && viewType.QueryDetails.TaskName != null && viewType.QueryDetails.TaskName != "")
                                {
                                    reportResultDetails.taskName = viewType.QueryDetails.TaskName;
                                }
                                else if (viewType != null && viewType.TargetUser != null && viewType.TargetUser.objTadpui.selectedItem != null)
                                {
                                    reportResultDetails.taskName = viewType.TargetUser.objTadpui.selectedItem.TaskName;
                                }
                                else if (viewType != null && viewType.reviewTaskName != "")
                                {
                                    reportResultDetails.taskName = viewType.reviewTaskName;
                                }
                                else
                                {
                                    reportResultDetails.taskName = exportReportName;
                                }
                                await reportResultDetails.LoadReportDetails();
                            }
                            else
                            {
                                // The stored query receives viewType.jobId as the @jobId
                                // parameter, and its rows are streamed from the reader into the
                                // worksheet.
                                var cmd1 = viewType.QueryToExportData;
                                SqlDataReader rd1 = null;
                                SqlCommand cmd = new SqlCommand();
                                SqlConnection con1 = new SqlConnection();

                                List<string> columns = new List<string>();

                                con1 = new SqlConnection(dblink);
                                con1.Open();

                                cmd = new SqlCommand();
                                cmd.Connection = con1;
                                cmd.CommandText = cmd1;
                                cmd.Parameters.AddWithValue("@jobId", viewType.jobId);

                                rd1 = cmd.ExecuteReader();

                                XlsxExporter exporter = new XlsxExporter();
                                exporter.excelFileName = ExcelSyncName;
                                exporter.LicenseType = Product.EvalType;
                                exporter.AgentLicenseType = Agentlicensetype;
                                ReportResultDetails reportResultDetails = new ReportResultDetails(exportReportName, _jobId, ExcelSyncName, viewType);
                                reportResultDetails.typeOfResult = ResultType.Export;
                                reportResultDetails.agentLicenseType = Agentlicensetype;
                                // Same precedence as the branch above, except that reviewTaskName
                                // is not consulted.
                                if (viewType != null && viewType.QueryDetails != null && viewType.QueryDetails.TaskName != null && viewType.QueryDetails.TaskName != "")
                                {
                                    reportResultDetails.taskName = viewType.QueryDetails.TaskName;
                                }
                                else if (viewType != null && viewType.TargetUser != null && viewType.TargetUser.objTadpui.selectedItem != null)
                                {
                                    reportResultDetails.taskName = viewType.TargetUser.objTadpui.selectedItem.TaskName;
                                }                           
                                else
                                {
                                    reportResultDetails.taskName = exportReportName;
                                }
                                // Column headers come from ReportResultDetails, while the rows
                                // come from the SQL reader.
                                exporter.CreateWorksheetWithSql(exportReportName, rd1, reportResultDetails.GetReportExportHeaders());
                                // The reader is closed before its connection, and both only after
                                // the worksheet has been written.
                                rd1.Close();
                                con1.Close();
                            }
                            break;
                        }
                    
                }

            
                // Reached after every branch that returns normally, including the settings loop
                // and an export type with no case, and it also shows lblxlsfilename.
                ExcelExportddl.Visibility = Visibility.Visible;
                ExcelExportddl.Text = "Exported Successfully.";
                lblxlsfilename.Visibility = Visibility.Visible;
        }


        private void Close_Click(object sender, RoutedEventArgs e)
        {
           this.Close();
        }

        /// <summary>
        /// Browse button: a cancelled dialog returns an empty SelectedPath, so the location falls
        /// back to CommonAppDataPath.
        /// </summary>
        private void btbrowse_Click(object sender, RoutedEventArgs e)
        {
           
            ExcelExportddl.Visibility = Visibility.Hidden;
            string path;
            System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog1.ShowDialog();
            path = folderBrowserDialog1.SelectedPath;

            if (path != "")
            {
                TxtExportLocation.Text = path;

            }
            else
            {
                TxtExportLocation.Text = CommonAppDataPath;
            }
       
        }        

        private void Button_Click(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Each load sets a new identifier and the default folder; the file-name template is filled
        /// only when a report name was given.
        /// </summary>
        private void Control_Loaded(object sender, RoutedEventArgs e)
        {
            uniqueIdentifier = Guid.NewGuid();
            string UserProfile = string.Empty;

            UserProfile = CommonAppDataPath;
            TxtExportLocation.Text = UserProfile;

            if(exportReportName !="")
            {
               TxtFileName.Text = "<ReportName>-<Timestamp>";
            }
          

        }

        /// <summary>
        /// Puts the FileName property value back into the file-name box.
        /// </summary>
        private void FileName_Click(object sender, RoutedEventArgs e)
        {
            TxtFileName.Text = fileName;
        }


        /// <summary>
        /// Builds label/value pairs describing the report from TaskSetting; it returns an empty
        /// dictionary when no settings load, and any exception is swallowed, so it returns the
        /// pairs added before the failure.
        /// </summary>
        private Dictionary<string, string> ExportCompleted()
        {

            Dictionary<string, string> ObjInfo = new Dictionary<string, string>();

            TaskSettings taskSettings = TaskSetting(exportReportName);
            try
            {
                if (taskSettings != null)
                {                    
                    ObjInfo.Add("Server Name", taskSettings.SourceAgent.AgentName);
                    // WebInstance reports are shown as "Audit & Compliance" when the report is
                    // "User Visits" and as "Usage" otherwise; other categories are shown as
                    // stored.
                    if(taskSettings.ReportInfo.reportCategory=="WebInstance" && taskSettings.ReportInfo.reportName != "User Visits")
                    { ObjInfo.Add("Report Category", "Usage"); }
                    else if (taskSettings.ReportInfo.reportCategory == "WebInstance" && taskSettings.ReportInfo.reportName == "User Visits")
                    { ObjInfo.Add("Report Category", "Audit & Compliance"); }
                    else {  ObjInfo.Add("Report Category", taskSettings.ReportInfo.reportCategory); }

                    ObjInfo.Add("Report Name", taskSettings.ReportInfo.reportName);
                    // For these five user and directory reports, the scope label comes from the
                    // first of three markers found in reportADScope.
                    if(exportReportName == "Deleted Users in AD" || exportReportName == "Disabled Users in AD" || exportReportName == "User Visits" || exportReportName == "Effective Permissions of Users" || exportReportName == "Inaccessible Objects")
                    {
                        string scp = "";
                        if(taskSettings.ReportInfo.reportADScope.Contains("ADSiteSearchScope")) { scp = "All Site Objects,"; } 
                        else if (taskSettings.ReportInfo.reportADScope.Contains("ADListSearchScope")) { scp += "All List Objects,"; }
                        else if (taskSettings.ReportInfo.reportADScope.Contains("ADListItemSearchScope")) { scp += "All List Item Objects,"; }
                        // Removes the trailing comma, for example "All Site Objects," becomes "All
                        // Site Objects".
                        scp = scp.TrimEnd(',');
                        ObjInfo.Add("Scope", scp);
                        ObjInfo.Add("Scope", taskSettings.ReportInfo.reportScopeInText);
                    }
                    else
                    {
                        ObjInfo.Add("Scope", taskSettings.ReportInfo.reportScopeInText);
                    }
                    
                    ObjInfo.Add("URL", taskSettings.ReportInfo.reportURL);
                    // The record count shown is viewType.pageNumberRange.
                    ObjInfo.Add("Number of Records", viewType.pageNumberRange.ToString());
                    if (taskSettings.ReportInfo.reportHasDateRange)
                    {
                        // "Last N Days" with reportDays 30 gives "Last 30 Days", "Custom Date"
                        // gives "From <start> To <end>", and any other value is shown as stored.
                        if (taskSettings.ReportInfo.ReportdateRange == "Last N Days")
                        {
                            ObjInfo.Add("Date range", "Last " + taskSettings.ReportInfo.reportDays + " Days");
                        }
                        else if (taskSettings.ReportInfo.ReportdateRange == "Custom Date")
                        {
                            ObjInfo.Add("Date range", "From " + taskSettings.ReportInfo.reportStartDate + " To " + taskSettings.ReportInfo.reportEndDate);
                        }
                        else
                        { ObjInfo.Add("Date range", taskSettings.ReportInfo.ReportdateRange); }
                    }
                    // The account list is added only for these three user reports.
                    if (exportReportName == "User Visits" || exportReportName == "Effective Permissions of Users" || exportReportName == "Inaccessible Objects")
                    {
                        ObjInfo.Add("Accounts", taskSettings.ReportInfo.reportADUserNames);
                    }
                }
                return ObjInfo;
            }
            catch (Exception ex) { }
            return ObjInfo;
        }
        /// <summary>
        /// Maps viewType.ReportCategory to a task-type code, leaving it empty for categories not
        /// listed, then finds the job's history folder and deserializes its settings file; any
        /// exception returns null, the same result as when no settings are found.
        /// </summary>
        private  TaskSettings TaskSetting(string taskName)
        {
            try
            {
                string taskType = "";

                
                if (viewType.ReportCategory == ReportType.ApplicationPages)
                {
                    taskType = "T106";
                }
                else if (viewType.ReportCategory == ReportType.Usage)
                {
                    taskType = "T107";
                }
                else if (viewType.ReportCategory == ReportType.AuditOrCompliance)
                {
                    taskType = "T108";
                }
                else if (viewType.ReportCategory == ReportType.FolderShare)
                {
                    taskType = "T109";
                }
                else if (viewType.ReportCategory == ReportType.ADReports)
                {
                    taskType = "T110";
                }
                else if (viewType.ReportCategory == ReportType.GapAnalysis)
                {
                    taskType = "T111";
                }
                else if (viewType.ReportCategory == ReportType.Permission)
                {
                    taskType = "T101";
                }


                TaskSettings taskSettings = null;
                // The history folder name is derived from the task name, the task type and the job
                // id.
                TaskHistoryBase taskHistoryBase = new TaskHistoryBase(taskName, taskType);
                string jobFolderName = taskHistoryBase.GetHistoryPath(taskName, taskType, _jobId.ToString());
                // The settings folder is "<TaskHistoryFolderPath>\<job folder>\settings", and
                // TaskBase picks the task's file inside it.
                string taskSettingsPath = TaskManagerBase.TaskHistoryFolderPath + @"\" + jobFolderName + @"\settings";
                string taskSettingsPath1 = TaskBase.GetTaskSettingsFile(taskName, taskSettingsPath);


                taskSettings = XmlSerializationManager<TaskSettings>.Deserialize(taskSettingsPath1);
                if (taskSettings != null)
                {
                    // The settings path is set before Read, so the loaded settings know which
                    // folder they came from.
                    taskSettings.TaskSettingsPath = taskSettingsPath;
                    taskSettings.Read();
                }
                return taskSettings;
            }
            catch (Exception ex) { return null; }
        }
        #endregion

        /// <summary>
        /// Lets the window be dragged by this panel; DragMove must be called while the left button
        /// is down, which this handler ensures.
        /// </summary>
        private void DockPanel_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            this.DragMove();
        }

        

        /// <summary>
        /// Opens the export topic of the help file kept next to the running executable; nothing
        /// happens if the file is missing.
        /// </summary>
        private void MenuToggleButton_Click(object sender, RoutedEventArgs e)
        {
            string helpfilepath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), @"Dockit SharePoint Manager.chm");
            if (File.Exists(helpfilepath))
            {
                System.Windows.Forms.Help.ShowHelp(null, helpfilepath, "/configuration/export-data.htm");
            }
        }

        /// <summary>
        /// Opens the workbook with the program the shell associates with it; failures are written
        /// to the error log and not shown to the user.
        /// </summary>
        private void OpenFile_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (File.Exists(ExcelSyncName))
                {
                    System.Diagnostics.ProcessStartInfo psi = new System.Diagnostics.ProcessStartInfo(ExcelSyncName);
                    System.Diagnostics.Process.Start(psi);
                }
            }
            catch (Exception excp)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("Export", "OpenFile_PreviewMouseDown", excp.Message);
            }
        }

        /// <summary>
        /// Any key in the location box hides the last message so it does not stay visible while the
        /// user edits.
        /// </summary>
        private void TxtExportLocation_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            ExcelExportddl.Visibility = Visibility.Hidden;
        }
        /// <summary>
        /// Same as for the location box: typing in the file-name box hides the last message.
        /// </summary>
        private void TxtFileName_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {            
            ExcelExportddl.Visibility = Visibility.Hidden;
        }

        private void TxtFileName_PreviewTextInput(object sender, System.Windows.Input.TextCompositionEventArgs e)
        {
           
        }
    }
}
