/*
 * Writes exported data into .xlsx workbooks with the Open XML SDK, streaming rows through an
 * OpenXmlWriter instead of building each sheet in memory. ExportExcel and CompareExcel get a
 * DataTable from the grid model that matches the export type and node. CreateWorksheetForFilter
 * pages a database table by ID ranges, and CreateWorksheetWithSql reads a caller's SqlDataReader;
 * these two reader paths share the same header, numeric-cell and row-cap logic. The constructors
 * store the job, node, export type, licence and target file. The summary, node and statistics
 * dictionaries and hyperlinkReferences are filled before CompareExcel, which writes them above the
 * data, and worksheetId gives the first sheet its id and rises for each extra sheet.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Common;
using System.Data;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Text;
namespace Pelvera.SPInsight.Core.Exporting
{

    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Names the single sheet in CreateWorksheetForFilter and prefixes every overflow sheet
        /// that CreateWorkSheetWithDataReader adds, so "Inventory" becomes "Inventory2",
        /// "Inventory3" and so on as worksheetId rises.
        /// </summary>
        public string _reportName = "";

        /// <summary>
        /// Filled only by the third constructor, which takes a list of node information instead of
        /// a single node id.
        /// </summary>
        public List<SPTreeNodeInformation> _informations = new List<SPTreeNodeInformation>();
        /// <summary>
        /// Read together with the static Product.EvalType by both reader-based writers to choose
        /// which row cap, if any, stops the loop.
        /// </summary>
        public EvalTypeEnum AgentLicenseType = EvalTypeEnum.Eval;
        /// <summary>
        /// Passed with entity2AgentLicenseType into each grid model that CompareExcel constructs,
        /// so each compared side carries its own licence type.
        /// </summary>
        public EvalTypeEnum entity1AgentLicenseType = EvalTypeEnum.Eval;
        public EvalTypeEnum entity2AgentLicenseType = EvalTypeEnum.Eval;

        /// <summary>
        /// Becomes the SheetId of the first sheet and is increased once for each overflow sheet; it
        /// is never reset, so a second export run on the same instance starts numbering from where
        /// the last run stopped.
        /// </summary>
        internal uint worksheetId = 1;
        /// <summary>
        /// Replaced with a fresh empty list whenever an Inventory or SPObject export runs.
        /// </summary>
        private List<InventorySettings> inventoryListModel = new List<InventorySettings>();
        /// <summary>
        /// Each entry becomes the Reference of one MergeCell element that CompareExcel writes after
        /// the auto filter; an empty list writes no MergeCells element at all.
        /// </summary>
        public List<string> hyperlinkReferences = new List<string>();
        /// <summary>
        /// Label and value pairs written as two-column rows above CompareExcel's data;
        /// AddSummaryDictionary fills it. CreateWorksheetWithSql takes its own parameter of the
        /// same name, which hides this field inside that method.
        /// </summary>
        public Dictionary<string, string> summarydictionary = new Dictionary<string, string>();
        /// <summary>
        /// Written as the second block of label rows in CompareExcel, with the enum member name as
        /// the label.
        /// </summary>
        public Dictionary<SPTreeNodeType, string> sptreeNodedictionary = new Dictionary<SPTreeNodeType, string>();
        /// <summary>
        /// Third block of label rows in CompareExcel; a null value becomes an empty cell because
        /// Nullable ToString returns an empty string.
        /// </summary>
        public Dictionary<string, int?> statisticsdictionary = new Dictionary<string, int?>();

        private List<Pelvera.SPInsight.Core.Models.DataModels.WebApplication> webApplicationListModel = new List<Pelvera.SPInsight.Core.Models.DataModels.WebApplication>();
        private List<SiteCollection> siteCollectionListModel = new List<SiteCollection>();
        private List<Web> webListModel = new List<Web>();
        private List<List> entireListModel = new List<List>();
        private List<Farm> farmListModel = new List<Farm>();


        /// <summary>
        /// Leaves the file name, export type, job, node ids and licence at their defaults; the
        /// export methods read these, so they must be set some other way before any export runs.
        /// </summary>
        public XlsxExporter() { }

        /// <summary>
        /// Stores the export context for ExportExcel and CompareExcel; IsTreeStructure keeps its
        /// default here, while the overload below sets it.
        /// </summary>
        public XlsxExporter(IStatusIndicator _indicator, string _conn, string _fileName, int _jobId, SPTreeNodeType _scope, ExportType _exportType, int? _uniqueId, int? _parentUniqueId, bool _nodeHasChildren, EvalTypeEnum _LicenseType)
        {
            indicator = _indicator;
            connectionString = _conn;
            excelFileName = _fileName;
            jobId = _jobId;
            _nodeType = _scope;
            exportType = _exportType;
            IsContainer = _nodeHasChildren;
            uniqueId = _uniqueId;
            parentUniqueId = _parentUniqueId;
            LicenseType = _LicenseType;
        }

        /// <summary>
        /// Same context as the overload above plus IsTreeStructure, which CompareExcel passes to
        /// the summary models' DataTableForSummaryExport.
        /// </summary>
        public XlsxExporter(IStatusIndicator _indicator, string _conn, string _fileName, int _jobId, SPTreeNodeType _scope, ExportType _exportType, int? _uniqueId, int? _parentUniqueId, bool _nodeHasChildren, bool _IsTreeStructure, EvalTypeEnum _LicenseType)
        {
            indicator = _indicator;
            connectionString = _conn;
            excelFileName = _fileName;
            jobId = _jobId;
            _nodeType = _scope;
            exportType = _exportType;
            IsContainer = _nodeHasChildren;
            uniqueId = _uniqueId;
            parentUniqueId = _parentUniqueId;
            IsTreeStructure = _IsTreeStructure;
            LicenseType = _LicenseType;
        }

        /// <summary>
        /// Takes a list of node information instead of one node; jobId, uniqueId and exportType
        /// stay at their defaults, so ExportExcel would pick its case from those defaults.
        /// </summary>
        public XlsxExporter(IStatusIndicator _indicator, string _constring, string _fileName, List<SPTreeNodeInformation> informations, SPTreeNodeType type, EvalTypeEnum _LicenseType)
        {
            indicator = _indicator;
            connectionString = _constring;
            excelFileName = _fileName;
            _informations = informations;
            _nodeType = type;
            LicenseType = _LicenseType;

        }

        /// <summary>
        /// Selects the data for the export type and writes it to excelFileName. The evaluation flag
        /// passed to each model is true only for an evaluation licence. A tree node's export (TreeNode,
        /// XLSX, SwitchPage) takes the table of the node's type; a snapshot's (SPObject) its inventory.
        /// </summary>
        public async Task ExportExcel()
        {
            // Starting from an empty table means an export type that no case handles still reaches
            // the writer below and produces a sheet with no data.
            DataTable exportDataTable = new DataTable();
            exportDataTable.Clear();
            switch (NodeExportType())
            {
                #region SummaryExport

                // Each summary case builds the grid model for that level and asks it for the table
                // of the node uniqueId within jobId; only the evaluation flag differs between the
                // two branches.
                case ExportType.Webapplication:

                    WebApplicationDataGridModel webapplicationModel = new WebApplicationDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = webapplicationModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = webapplicationModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.Sitecollection:
                    SiteCollectionDataGridModel sitecollectionModel = new SiteCollectionDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = sitecollectionModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = sitecollectionModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.Site:
                    WebDataGridModel webModel = new WebDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = webModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = webModel.DataTableForExport(uniqueId, jobId, false);

                    break;
                case ExportType.List:
                    ListDataGridModel listModel = new ListDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = listModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = listModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                // Library uses the same ListDataGridModel call as List, so for the same node id
                // both cases return the same table.
                case ExportType.Library:
                    ListDataGridModel entirelistModel = new ListDataGridModel();

                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = entirelistModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = entirelistModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.Farm:
                    FarmDataGridModel farmModel = new FarmDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = farmModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = farmModel.DataTableForExport(uniqueId, jobId, false);

                    break;

                #endregion

                #region MapExport

                // NodeExportType never maps a node onto these tree-view cases, so they run only
                // when exportType is set to one of them directly.
                case ExportType.TreenodeWebApplication:
                    TreeViewNodeWebApplicationModel TwCatalogWebApplicationModel = new TreeViewNodeWebApplicationModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = TwCatalogWebApplicationModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = TwCatalogWebApplicationModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.TreenodeSitecollection:
                    TreeViewNodeSiteCollectionModel TwCatalogSiteCollectionModel = new TreeViewNodeSiteCollectionModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = TwCatalogSiteCollectionModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = TwCatalogSiteCollectionModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.TreenodeSite:
                    TreeViewNodeWebModel TwCatalogWebModel = new TreeViewNodeWebModel();

                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = TwCatalogWebModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = TwCatalogWebModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                case ExportType.TreenodeList:
                    TreeViewNodeListModel TwCatalogListModel = new TreeViewNodeListModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = TwCatalogListModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = TwCatalogListModel.DataTableForExport(uniqueId, jobId, false);
                    break;

                case ExportType.TreenodeLibrary:
                    TreeViewNodeLibraryModel TwCatalogLibraryModel = new TreeViewNodeLibraryModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = TwCatalogLibraryModel.DataTableForExport(uniqueId, jobId, true);
                    else
                        exportDataTable = TwCatalogLibraryModel.DataTableForExport(uniqueId, jobId, false);
                    break;
                #endregion

                #region Inventory
                // Both inventory types share one path: the inventory list is reset, and the table
                // comes from the list model's inventory query rather than its plain export query.
                case ExportType.Inventory:
                case ExportType.SPObject:
                    inventoryListModel = new List<InventorySettings>();
                    ListDataGridModel entireInventoryListModel = new ListDataGridModel();
                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = entireInventoryListModel.DataTableForInventoryExport(uniqueId, jobId, true);
                    else
                        exportDataTable = entireInventoryListModel.DataTableForInventoryExport(uniqueId, jobId, false);
                    break;
                #endregion

                #region  DataLossExport
                // Data loss reports come from the node attribute model instead of a level-specific
                // grid model.
                case ExportType.DataLoss:
                    NodeAttributesDataGridModel dataLossMigration = new NodeAttributesDataGridModel();

                    if (LicenseType == EvalTypeEnum.Eval)
                        exportDataTable = dataLossMigration.DataTableForDataLossReports(uniqueId, jobId, true);
                    else
                        exportDataTable = dataLossMigration.DataTableForDataLossReports(uniqueId, jobId, false);
                    break;
                #endregion

                #region  CustomFieldsExport
                // Custom fields come from the shared API.API.ListCustomFields table and are
                // written here, without the licence argument; the check after the switch skips
                // them so they are not written twice.
                case ExportType.CustomFields:
                    DataTable sqlExportDataTable = new DataTable();
                    {
                        sqlExportDataTable = API.API.ListCustomFields;

                    }

                    WorkbookPart workbookPart = null;
                    int row = 0;
                    WorksheetPart worksheetPart = null;
                    try
                    {
                        string worksheetName = "Sheet1";
                        // Both parts start null and are passed by reference, so
                        // CreateWorksheet_SQL can create them and hand them back; the sheet is
                        // named "Sheet1" with id 1 and row argument 0.
                        CreateWorksheet_SQL(worksheetName, 1, ref workbookPart, row, ref worksheetPart, sqlExportDataTable, null);

                    }
                    catch (Exception)
                    {

                        // The catch rethrows unchanged, so a failure while writing the custom
                        // fields sheet reaches the caller of ExportExcel.
                        throw;
                    }



                    break;
                    #endregion
            }
            // Every other export type, including one no case matched, writes its table here and
            // passes the licence so the writer can apply it.
            if (exportType != ExportType.CustomFields)
            {
                WorkbookPart tableWorkbookPart = null;
                WorksheetPart tableWorksheetPart = null;
                CreateWorksheet_SQL("Sheet1", 1, ref tableWorkbookPart, 0, ref tableWorksheetPart, exportDataTable, null, LicenseType);
            }
        }

        /// <summary>The export type whose table a tree node's export writes: that of the node's type.</summary>
        private ExportType NodeExportType()
        {
            // Any export type other than these three already names its own table and passes
            // through unchanged.
            if (exportType != ExportType.TreeNode && exportType != ExportType.XLSX && exportType != ExportType.SwitchPage)
                return exportType;
            switch (_nodeType)
            {
                case SPTreeNodeType.Farm: return ExportType.Farm;
                case SPTreeNodeType.WebApplication: return ExportType.Webapplication;
                // Both spellings of the site collection node type lead to the same site collection
                // table.
                case SPTreeNodeType.SiteCollection:
                case SPTreeNodeType.Sitecollection: return ExportType.Sitecollection;
                // Site, Web and SubSite nodes all export through the site table.
                case SPTreeNodeType.Site:
                case SPTreeNodeType.Web:
                case SPTreeNodeType.SubSite: return ExportType.Site;
                case SPTreeNodeType.Library: return ExportType.Library;
                case SPTreeNodeType.List: return ExportType.List;
                // A node type without a case keeps TreeNode, XLSX or SwitchPage, which
                // ExportExcel's switch does not handle, so the export writes an empty table.
                default: return exportType;
            }
        }



        /// <summary>
        /// The instance holds no open resources between calls; each writer method opens and closes
        /// its own document and connections.
        /// </summary>
        public void Dispose()
        {

        }

        /// <summary>
        /// Streams a whole database table into excelFileName. It counts the rows, reads them in
        /// inclusive ID windows of 5000 on one connection, and passes each batch to
        /// CreateWorkSheetWithDataReader. The row counter and writer are shared by reference across
        /// batches, so rows continue down the sheet and onto overflow sheets. Any error is logged
        /// and not rethrown.
        /// </summary>
        public void CreateWorksheetForFilter(string tableName)

        {
            try
            {
                using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
                {
                    string worksheetName = _reportName;
                    #region To check worksheetname exceeds 30 chars
                    try
                    {
                        // A name of 30 characters or more is replaced outright instead of being
                        // shortened; a null _reportName throws here, and the name stays null after
                        // the error is logged.
                        if (worksheetName.Length >= 30)//Excel restricts the length of sheet names
                        {
                            worksheetName = "Sheet";
                        }
                    }
                    catch (Exception ex1)
                    {

                        ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheetForFilter", "Sheet Name", ex1);
                    }
                    #endregion

                    try
                    {
                        WorkbookPart workbookpart = spreadsheetDocument.AddWorkbookPart();
                        workbookpart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                        WorksheetPart worksheetPart = workbookpart.AddNewPart<WorksheetPart>();

                        // The Sheet links the workbook to the worksheet part through its
                        // relationship id; overflow sheets are appended to this same Sheets
                        // element later.
                        Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());
                        Sheet sheet = new Sheet() { Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart), SheetId = worksheetId, Name = worksheetName };
                        //append all sheets to Sheets from workbook
                        sheets.Append(sheet);
                        // The stylesheet is attached and saved before any rows are streamed, so
                        // the style index arguments passed to the cell writers resolve against it.
                        WorkbookStylesPart stylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                        stylesPart.Stylesheet = CreateStylesheet();
                        stylesPart.Stylesheet.Save();

                        AutoFilter filter = null;

                        // Worksheet and SheetData stay open while batches are streamed and are
                        // closed only after the last batch, so every batch lands in the same
                        // SheetData unless a rollover opens a new one.
                        OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                        writer.WriteStartElement(new Worksheet());
                        writer.WriteStartElement(new SheetData());

                        //Here we are using Datareader and scrolling through records
                        DBConnectionString dBConnectionString = new DBConnectionString();
                        string constring = dBConnectionString.GetConnectionString();



                        SqlDataReader dr = null;
                        SqlConnection con = new SqlConnection(constring);
                        con.Open();
                        // GetRecordCount returns 0 on any failure, which sends the export down the
                        // single-window branch.
                        long recordCount = GetRecordCount(tableName);
                        // Despite its name, this is the sheet row counter. Row 4 holds the header
                        // and data starts at row 5; it is passed by reference so it keeps counting
                        // across batches and overflow sheets.
                        long columnIndex = 4;
                        // The windows are inclusive, so the first reads IDs 0 to 5000 and later
                        // ones read 5001 to 10000, 10001 to 15000, and so on.
                        long start = 0, end = 5000;
                        int columnCount = 0;
                        string[] columnLetters = null;
                        // Worked example: 12000 rows gives windows 0–5000, 5001–10000 and
                        // 10001–15000, while recordCount drops from 12000 to 7000, to 2000 and
                        // then to -3000, ending the loop after the third batch.
                        if (recordCount > 5000)
                        {
                            do
                            {
                                dr = GetRecords(tableName, start, end, con);
                                // The counter is still 4 only before the first batch writes any
                                // row, so the column letters and the auto filter are built once,
                                // from the first reader's field count.
                                if (columnIndex == 4)
                                {
                                    columnCount = dr.FieldCount;
                                    columnLetters = new string[columnCount];
                                    for (int c = 0; c < columnCount; c++)
                                    {
                                        //create all excel column letters
                                        columnLetters[c] = GetExcelAlphaString(c);
                                    }
                                    // The range always runs from row 4 to row 20 whatever the row
                                    // count; for three columns it is "A4:C20".
                                    filter = new AutoFilter() { Reference = columnLetters.First().ToString() + "4" + ":" + columnLetters.Last().ToString() + "20" };
                                }
                                // This call may roll onto a new sheet and replace writer through
                                // the reference, so the code after it works on whichever sheet was
                                // opened last.
                                CreateWorkSheetWithDataReader(ref writer, ref columnIndex, dr, spreadsheetDocument, filter);
                                start = end + 1;
                                end = end + 5000;
                                recordCount = recordCount - 5000;


                                if (recordCount <= 0)
                                {
                                    break;
                                }
                            } while (recordCount > 0);
                        }
                        else
                        {
                            // With 5000 rows or fewer, a single window of IDs 0 to 5000 is read,
                            // and filter stays null, so this path writes no auto filter.
                            dr = GetRecords(tableName, start, end, con);
                            columnCount = dr.FieldCount;
                            columnLetters = new string[columnCount];
                            for (int c = 0; c < columnCount; c++)
                            {
                                //create all excel column letters
                                columnLetters[c] = GetExcelAlphaString(c);
                            }

                            CreateWorkSheetWithDataReader(ref writer, ref columnIndex, dr, spreadsheetDocument, filter);
                        }
                        // Closes only the last reader assigned; the connection is closed after it.
                        dr.Close();

                        con.Close();
                        // Closes SheetData on the current sheet. The auto filter must come after
                        // it, because autoFilter follows sheetData in the worksheet schema.
                        writer.WriteEndElement();
                        if (filter != null)
                        {
                            writer.WriteStartElement(filter);
                            writer.WriteEndElement();
                        }

                        // Closing the writer also finishes the still-open Worksheet element.
                        writer.Close();


                        spreadsheetDocument.WorkbookPart.Workbook.Save();
                        spreadsheetDocument.Close();
                    }
                    catch (Exception ex2)
                    {

                        // Errors during writing are logged but not rethrown, so a half-written
                        // file can be left at excelFileName.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheetForFilter", ex2);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorksheetForFilter", ex);
            }
        }

        /// <summary>
        /// Writes every row of dataReader as a sheet row. rowCount is both input and output: at 4
        /// it writes a header of field names first. When rowCount passes MaxRowsPerSheet, the
        /// current sheet is closed and a new one is added, and writer is replaced through the
        /// reference. It stops early when the licence row cap is reached, and it logs errors
        /// without rethrowing them.
        /// </summary>
        internal void CreateWorkSheetWithDataReader(ref OpenXmlWriter writer, ref long rowCount, SqlDataReader dataReader, SpreadsheetDocument spreadsheetDocument, AutoFilter filter)
        {
            try
            {
                string cellValue = "";
                // The letters are indexed by field position and joined with the row number to form
                // cell references such as the first column on row 5.
                int FC = dataReader.FieldCount;
                string[] columnLetters = new string[FC];
                for (int k = 0; k < FC; k++)
                {
                    //create all excel column letters
                    columnLetters[k] = GetExcelAlphaString(k);
                }


                #region Inserting Data to excel

                while (dataReader.Read())
                {
                    // Rollover closes SheetData, writes the same filter onto the old sheet, closes
                    // its writer, then registers a new worksheet part under the next worksheetId.
                    if (rowCount > MaxRowsPerSheet)
                    {
                        writer.WriteEndElement();
                        if (filter != null)
                        {
                            writer.WriteStartElement(filter);
                            writer.WriteEndElement();
                        }

                        writer.Close();
                        worksheetId++;
                        WorksheetPart nextWorksheetPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorksheetPart>();
                        Sheets sheetsf = spreadsheetDocument.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                        // Overflow sheet names are not checked against the 30-character limit that
                        // is applied to the first sheet's name.
                        Sheet sheetf = new Sheet() { Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(nextWorksheetPart), SheetId = worksheetId, Name = _reportName + worksheetId };
                        sheetsf.Append(sheetf);

                        writer = OpenXmlWriter.Create(nextWorksheetPart);
                        writer.WriteStartElement(new Worksheet());
                        // A Columns element giving columns 1 and 2 a width of 35 must come before
                        // SheetData in the schema, so it is written before the new SheetData is
                        // opened.
                        writer.WriteStartElement(new Columns());
                        List<OpenXmlAttribute> attributes = new List<OpenXmlAttribute>();
                        attributes.Add(new OpenXmlAttribute("min", null, "1"));
                        attributes.Add(new OpenXmlAttribute("max", null, "2"));
                        attributes.Add(new OpenXmlAttribute("width", null, "35"));
                        attributes.Add(new OpenXmlAttribute("bestfit", null, "1"));
                        writer.WriteStartElement(new Column(), attributes);
                        writer.WriteEndElement();
                        writer.WriteEndElement();
                        writer.WriteStartElement(new SheetData());

                        // Resetting to 4 makes the block below repeat the header on the new sheet,
                        // and it also restarts the row count that the licence cap compares
                        // against.
                        rowCount = 4;
                    }
                    // The header and the current record are written in the same loop pass: the
                    // header takes row 4, the counter moves to 5, and the data block below then
                    // writes this record, so the first record is kept.
                    if (rowCount == 4)
                    {
                        writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                        for (int j = 0; j <= dataReader.FieldCount - 1; j++)
                        {

                            InsertCell(columnLetters[j] + rowCount.ToString(), dataReader.GetName(j), ref writer, 1);
                        }
                        rowCount++;
                        writer.WriteEndElement();
                    }
                    double number = 0;
                    long longint = 0;
                    Convert.ToDateTime("01/01/0001 00:00:00");
                    if (rowCount >= 5)
                    {
                        writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                        for (int i = 0; i < FC; i++)
                        {
                            // double.TryParse uses the current culture. Under a culture with a
                            // comma decimal separator, "1,5" parses as 1.5 and is written in
                            // invariant form as "1.5"; text that does not parse is written as a
                            // string cell.
                            cellValue = dataReader.GetValue(i).ToString();
                            number = 0;
                            if (double.TryParse(cellValue, out number) || long.TryParse(cellValue, out longint))
                            {
                                cellValue = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                InsertNumberCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                            }
                            else
                            {
                                InsertCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                            }
                        }
                        rowCount++;
                        writer.WriteEndElement();
                    }
                    // When the product is licensed but the agent is an evaluation, a positive
                    // Product.RecordCount caps rowCount; otherwise rows continue only while
                    // rowCount is at most MinRecordCount. The else branch applies the cap when
                    // either is an evaluation. Example with RecordCount 500: the record on row 500
                    // raises rowCount to 501 and the loop breaks, so rows 5 to 500 hold 496
                    // records.
                    if (Pelvera.SPInsight.Core.Common.Product.EvalType != EvalTypeEnum.Eval && AgentLicenseType == EvalTypeEnum.Eval)
                    {
                        if (Pelvera.SPInsight.Core.Common.Product.RecordCount > 0)
                        { if (rowCount > Pelvera.SPInsight.Core.Common.Product.RecordCount)
                                break;
                        }
                        else
                        {
                            if (rowCount <= Pelvera.SPInsight.Core.Common.Product.MinRecordCount)
                            {
                                // continue here only skips the break below; the loop reads the
                                // next record exactly as it would without it.
                                continue;
                            }
                            break;
                        }
                    }
                    else
                    { if ((Pelvera.SPInsight.Core.Common.Product.EvalType == EvalTypeEnum.Eval || AgentLicenseType == EvalTypeEnum.Eval) && Pelvera.SPInsight.Core.Common.Product.RecordCount > 0)
                        {
                            { if (rowCount > Pelvera.SPInsight.Core.Common.Product.RecordCount)
                                    break;
                            }
                        }
                    }
                }

                #endregion
            }
            catch (Exception ex)
            {
                // The writer and rowCount keep whatever state they had when the error occurred,
                // and the caller goes on to close them.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateWorkSheetWithDataReader", ex);
            }
        }
        /// <summary>
        /// Opens its own connection instead of using the caller's, and returns 0 on any failure;
        /// the int cast matches COUNT(*), which SQL Server returns as int.
        /// </summary>
        internal long GetRecordCount(string tableName)
        {
            long questions = 0;
            try
            {
                DBConnectionString dBConnectionString = new DBConnectionString();
                string constring = dBConnectionString.GetConnectionString();


                SqlConnection con = new SqlConnection(constring);
                con.Open();
                SqlCommand cmd = new SqlCommand("Select Count(*) from " + tableName + "", con);

                int questions1 = (int)cmd.ExecuteScalar();
                questions = Convert.ToInt64(questions1);
                con.Close();
                return questions;
            }
            catch (Exception)
            {
                return questions;
            }
        }
        /// <summary>
        /// BETWEEN is inclusive at both ends. The connection must already be open, and the caller
        /// closes the returned reader. On any failure it returns null.
        /// </summary>
        internal SqlDataReader GetRecords(string tableName, long start, long end, SqlConnection con)
        {
            SqlDataReader dr = null;
            try
            {
                SqlCommand cmd = new SqlCommand("Select * from " + tableName + " where ID between @start and @end", con);
                cmd.Parameters.AddWithValue("@start", start);
                cmd.Parameters.AddWithValue("@end", end);
                dr = cmd.ExecuteReader();
            }
            catch (Exception)
            {
                return null;
            }
            return dr;
        }
        #region Reports Export
        /// <summary>
        /// Writes one sheet from a caller's reader: a title on row 3, the optional summary pairs
        /// from row 4, a blank row, the header, then the data, with an auto filter from the header
        /// row to the last row. It closes dataReader on success. Any error after setup is swallowed
        /// without logging.
        /// </summary>
        public void CreateWorksheetWithSql(string worksheetName, System.Data.SqlClient.SqlDataReader dataReader, Dictionary<string, string> summarydictionary = null)
        {
            WorkbookPart workbookPart = null;
            WorksheetPart worksheetPart = null;

            // Create a spreadsheet document by supplying the filepath.
            // By default, AutoSave = true, Editable = true, and Type = xlsx.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
            {

                #region To check worksheetname exceeds 30 chars
                try
                {
                    if (worksheetName.Length >= 30)//Excel restricts the length of sheet names
                    {
                        worksheetName = "Sheet";
                    }
                }
                catch (Exception ex1)
                {

                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateExcelDocuemnt", "Sheet Name", ex1);
                }
                #endregion

                // Errors in the whole writing block fall into a catch that neither logs nor
                // rethrows, so the file can remain without a saved workbook.
                try
                {
                    workbookPart = spreadsheetDocument.AddWorkbookPart();
                    workbookPart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                    worksheetPart = workbookPart.AddNewPart<WorksheetPart>();

                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild(new Sheets());
                    Sheet sheet = new Sheet() { Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart), SheetId = worksheetId, Name = worksheetName };
                    //append all sheets to Sheets from workbook
                    sheets.Append(sheet);
                    WorkbookStylesPart stylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    stylesPart.Stylesheet = CreateStylesheet();
                    stylesPart.Stylesheet.Save();

                    AutoFilter filter = null;

                    OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                    writer.WriteStartElement(new Worksheet());
                    writer.WriteStartElement(new SheetData());
                    string cellValue = "";

                    /*********************Summary********************/
                    writer.WriteStartElement(new Row() { RowIndex = 3 });

                    // The title cell uses style 5 and says "Summary", with an evaluation note
                    // added only for an evaluation licence.
                    if (LicenseType == EvalTypeEnum.Eval)
                        cellValue = "Summary ( Note: This evaluation copy exports only the first 500 records ) ";
                    else
                        cellValue = "Summary";
                    InsertCell(GetExcelAlphaString(0) + 3, cellValue, ref writer, 5);
                    writer.WriteEndElement();

                    //Get the number of columns in the result
                    int FC = dataReader.FieldCount;
                    string[] columnLetters = new string[FC];
                    for (int k = 0; k < FC; k++)
                    {
                        //create all excel column letters
                        columnLetters[k] = GetExcelAlphaString(k);
                    }
                    // rowCount is the next sheet row to write. startrowCount marks the header row
                    // that the auto filter starts from; it stays 4 when there is no summary.
                    int rowCount = 4;
                    int startrowCount = rowCount;
                    double number = 0;
                    #region Inserting Data to excel
                    while (dataReader.Read())
                    {
                        // The summary block and the header are written only when the first record
                        // arrives, so a reader with no rows produces only the title row.
                        if (rowCount == 4)
                        {
                            #region Summary Data
                            // Worked example: two summary pairs take rows 4 and 5 and move the
                            // counter to 6, one blank row makes it 7, the header goes on row 7,
                            // and the first record on row 8.
                            if (summarydictionary != null)
                            {
                                foreach (KeyValuePair<string, string> pair in summarydictionary)
                                {
                                    writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                                    cellValue = "";
                                    var key = pair.Key.ToString();
                                    cellValue = pair.Value.ToString();

                                    InsertCell(GetExcelAlphaString(0) + rowCount.ToString(), key, ref writer, 2);
                                    // Numeric summary values are rewritten in invariant form and
                                    // stored as number cells; anything else stays text.
                                    if (double.TryParse(cellValue, out double number2))
                                    {
                                        cellValue = number2.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        InsertNumberCell(GetExcelAlphaString(1) + rowCount.ToString(), cellValue, ref writer, 0);
                                    }
                                    else
                                    {
                                        InsertCell(GetExcelAlphaString(1) + rowCount.ToString(), cellValue, ref writer, 0);

                                    }
                                    writer.WriteEndElement();
                                    rowCount++;
                                }
                                rowCount++;
                                startrowCount = rowCount;

                            }
                            #endregion
                            writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                            for (int j = 0; j <= dataReader.FieldCount - 1; j++)
                            {

                                InsertCell(columnLetters[j] + rowCount.ToString(), dataReader.GetName(j), ref writer, 1);
                            }
                            rowCount++;
                            writer.WriteEndElement();
                        }
                        {
                            long longint = 0;
                            Convert.ToDateTime("01/01/0001 00:00:00");

                            // This is always true once the header has been written, so the record
                            // that triggered the header is written on the next row in the same
                            // pass.
                            if (rowCount >= 5)
                            {
                                writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                                for (int i = 0; i < FC; i++)
                                {
                                    cellValue = dataReader.GetValue(i).ToString();
                                    number = 0;
                                    if (double.TryParse(cellValue, out number) || long.TryParse(cellValue, out longint))
                                    {
                                        cellValue = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        InsertNumberCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                                    }
                                    else
                                    {
                                        InsertCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                                    }
                                }
                                rowCount++;
                                writer.WriteEndElement();
                            }
                        }
                        // Same licence caps as CreateWorkSheetWithDataReader, but the counter
                        // includes the title, summary and blank rows, so summary rows here reduce
                        // the number of records that fit under the cap.
                        if (Pelvera.SPInsight.Core.Common.Product.EvalType != EvalTypeEnum.Eval && AgentLicenseType == EvalTypeEnum.Eval)
                        {

                            if (Pelvera.SPInsight.Core.Common.Product.RecordCount > 0)
                            {
                                if (rowCount <= Pelvera.SPInsight.Core.Common.Product.RecordCount)
                                    continue;
                                else
                                    break;
                            }
                            else
                            {
                                if (rowCount <= Pelvera.SPInsight.Core.Common.Product.MinRecordCount)
                                {
                                    continue;
                                }
                                break;
                            }

                        }
                        else
                        {
                            if ((Pelvera.SPInsight.Core.Common.Product.EvalType == EvalTypeEnum.Eval || AgentLicenseType == EvalTypeEnum.Eval) && Pelvera.SPInsight.Core.Common.Product.RecordCount > 0)
                            {
                                if (rowCount > Pelvera.SPInsight.Core.Common.Product.RecordCount)
                                {
                                    break;
                                }

                            }
                        }
                    }
                    // The filter spans from the header row to the last row written. If the reader
                    // had no rows, the column letters array is empty and First() throws. That
                    // exception is swallowed by the catch below, leaving the document unsaved.
                    filter = new AutoFilter() { Reference = columnLetters.First().ToString() + startrowCount + ":" + columnLetters.Last().ToString() + Math.Max(startrowCount, rowCount - 1) };
                    #endregion

                    writer.WriteEndElement();
                    if (filter != null)
                    {
                        writer.WriteStartElement(filter);
                        writer.WriteEndElement();
                    }

                    writer.Close();
                    // The reader is closed only on this success path; after an error the caller
                    // still owns it.
                    dataReader.Close();
                    spreadsheetDocument.WorkbookPart.Workbook.Save();
                    spreadsheetDocument.Close();
                }
                catch (Exception)
                {
                }
            }
        }
        #endregion
        #region Comparion Reports Export
        /// <summary>
        /// Builds a comparison workbook. It picks the summary grid model by exportType, constructed
        /// with both entities' licence types, then writes the three label dictionaries, the group
        /// labels, the header on row 4 and the data from row 5. It adds the auto filter and any
        /// merge cells from hyperlinkReferences. Errors inside the document are swallowed.
        /// </summary>
        public async Task CompareExcel()
        {
            {

                string worksheetName = "";
                DataTable exportDataTable = new DataTable();
                exportDataTable.Clear();
                // This switches on exportType directly, not through NodeExportType; any other type
                // leaves an empty table and an empty sheet name.
                switch (exportType)
                {
                    case ExportType.WebapplicationSummaryExport:
                        WebApplicationDataGridModel webapplicationModel = new WebApplicationDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        // List and library summaries share ListDataGridModel and differ only in
                        // the fifth argument, which is true only for the library case.
                        exportDataTable = webapplicationModel.DataTableForSummaryExport(uniqueId, jobId, parentUniqueId, IsContainer, false, IsTreeStructure);
                        // The enum member name forms the sheet name, for example "WebApplication
                        // Summary", which is under the 30-character limit.
                        worksheetName = SPTreeNodeType.WebApplication.ToString() + " Summary";
                        break;
                    case ExportType.SitecollectionSummaryExport:
                        SiteCollectionDataGridModel sitecollectionModel = new SiteCollectionDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        exportDataTable = sitecollectionModel.DataTableForSummaryExport(uniqueId, jobId, parentUniqueId, IsContainer, false, IsTreeStructure);
                        worksheetName = SPTreeNodeType.Sitecollection.ToString() + " Summary";
                        break;
                    case ExportType.SiteSummaryExport:
                        WebDataGridModel webModel = new WebDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        exportDataTable = webModel.DataTableForSummaryExport(uniqueId, jobId, parentUniqueId, IsContainer, false, IsTreeStructure);
                        worksheetName = SPTreeNodeType.Site.ToString() + " Summary";
                        break;
                    case ExportType.ListSummaryExport:
                        ListDataGridModel listModel = new ListDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        exportDataTable = listModel.DataTableForSummaryExport(uniqueId, jobId, parentUniqueId, IsContainer, false, IsTreeStructure);
                        worksheetName = SPTreeNodeType.List.ToString() + " Summary";
                        break;
                    case ExportType.LibrarySummaryExport:
                        ListDataGridModel entirelistModel = new ListDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        exportDataTable = entirelistModel.DataTableForSummaryExport(uniqueId, jobId, parentUniqueId, IsContainer, true, IsTreeStructure);
                        worksheetName = SPTreeNodeType.Library.ToString() + " Summary";
                        break;
                    case ExportType.FarmExport:
                        FarmDataGridModel farmModel = new FarmDataGridModel(entity1AgentLicenseType, entity2AgentLicenseType);
                        // The farm summary takes only the node and job ids, without the parent,
                        // container or tree-structure arguments.
                        exportDataTable = farmModel.DataTableForSummaryExport(uniqueId, jobId);
                        worksheetName = SPTreeNodeType.Farm.ToString() + " Summary";
                        break;
                }

                {
                    WorkbookPart workbookPart = null;
                    int row = 0;
                    WorksheetPart worksheetPart = null;

                    // Create a spreadsheet document by supplying the filepath.
                    // By default, AutoSave = true, Editable = true, and Type = xlsx.
                    using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook))
                    {
                        #region To check worksheetname exceeds 30 chars
                        try
                        {
                            if (worksheetName.Length >= 30)//Excel restricts the length of sheet names
                            {
                                worksheetName = "Sheet";
                            }
                        }
                        catch (Exception ex1)
                        {

                            ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CreateExcelDocuemnt", "Sheet Name", ex1);
                        }
                        #endregion

                        try
                        {
                            workbookPart = spreadsheetDocument.AddWorkbookPart();
                            workbookPart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();
                            worksheetPart = workbookPart.AddNewPart<WorksheetPart>();

                            Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild(new Sheets());
                            Sheet sheet = new Sheet() { Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart), SheetId = worksheetId, Name = worksheetName };
                            //append all sheets to Sheets from workbook
                            sheets.Append(sheet);
                            WorkbookStylesPart stylesPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                            stylesPart.Stylesheet = CreateStylesheet();
                            stylesPart.Stylesheet.Save();

                            AutoFilter filter = null;
                            int startrowCount = 4;
                            OpenXmlWriter writer = OpenXmlWriter.Create(worksheetPart);
                            writer.WriteStartElement(new Worksheet());
                            writer.WriteStartElement(new SheetData());
                            #region Summary Data

                            if (summarydictionary != null)
                            {
                                // The filter start row grows by each block's count plus one blank
                                // row. With 3 summary, 2 node and 4 statistics entries it goes 8,
                                // 11, 16, and then 18 after the later +2. All three dictionaries
                                // start non-null, so each empty block still adds 1.
                                startrowCount = 4 + this.summarydictionary.Count + 1;
                                foreach (KeyValuePair<string, string> pair in summarydictionary)
                                {
                                    writer.WriteStartElement(new Row() { RowIndex = (UInt32)row });
                                    var key = pair.Key.ToString();
                                    var value = pair.Value.ToString();

                                    InsertCell(GetExcelAlphaString(0) + row.ToString(), key, ref writer, 2);
                                    if (double.TryParse(value, out double number2))
                                    {
                                        value = number2.ToString();
                                        InsertCell(GetExcelAlphaString(1) + row.ToString(), value, ref writer, 0);
                                    }
                                    else
                                    {
                                        InsertCell(GetExcelAlphaString(1) + row.ToString(), value, ref writer, 0);

                                    }
                                    writer.WriteEndElement();
                                    row++;
                                }
                                row++;
                            }
                            // This block does not depend on the one above, so it runs whenever the
                            // dictionary is non-null, including when it is empty.
                            if (sptreeNodedictionary != null)
                            {
                                startrowCount = startrowCount + this.sptreeNodedictionary.Count + 1;
                                foreach (KeyValuePair<SPTreeNodeType, string> pair in sptreeNodedictionary)
                                {
                                    writer.WriteStartElement(new Row() { RowIndex = (UInt32)row });
                                    var key = pair.Key.ToString();
                                    var value = pair.Value.ToString();

                                    InsertCell(GetExcelAlphaString(0) + row.ToString(), key, ref writer, 2);

                                    if (double.TryParse(value, out double number))
                                    {
                                        value = number.ToString();
                                        InsertCell(GetExcelAlphaString(1) + row.ToString(), value, ref writer, 0);
                                    }
                                    else
                                    {
                                        InsertCell(GetExcelAlphaString(1) + row.ToString(), value, ref writer, 0);

                                    }
                                    writer.WriteEndElement();
                                    row++;
                                }
                                row++;
                            }
                            if (statisticsdictionary != null)
                            {
                                startrowCount = startrowCount + this.statisticsdictionary.Count + 1;

                                foreach (KeyValuePair<string, int?> pair in statisticsdictionary)
                                {
                                    writer.WriteStartElement(new Row() { RowIndex = (UInt32)row });
                                    var key = pair.Key.ToString();
                                    // A null count becomes an empty string, and the value is
                                    // always written as text, unlike the other two blocks, which
                                    // at least check whether the value parses.
                                    var value = pair.Value.ToString();

                                    InsertCell(GetExcelAlphaString(0) + row.ToString(), key, ref writer, 2);

                                    InsertCell(GetExcelAlphaString(1) + row.ToString(), value, ref writer, 0);

                                    writer.WriteEndElement();
                                    row++;
                                }
                                row++;
                            }
                            #endregion

                            #region  Data

                            // This holds the number of data rows, not columns; a table with no
                            // rows is passed to CreateWorksheet_SQL with start row 4 instead of
                            // being written here.
                            int columnCount = exportDataTable.Rows.Count;
                            if (columnCount == 0)
                            {
                                CreateWorksheet_SQL(worksheetName, worksheetId, ref workbookPart, 4, ref worksheetPart, exportDataTable, null, LicenseType);

                            }
                            else
                            {
                                // Evaluation exports keep only the first row for each URL Title.
                                // For example, rows titled A, A, B become A, B. The table must
                                // have a string column named "URL Title", or Field throws.
                                if (LicenseType == EvalTypeEnum.Eval || (exportType == ExportType.TreenodeSite && WebApplicationDataGridModel.IsAnyWebApplication))
                                {
                                    exportDataTable = exportDataTable.AsEnumerable().GroupBy(r => r.Field<string>("URL Title")).Select(g => g.First()).CopyToDataTable();

                                }
                                // Evaluation list and library exports also keep only the first row
                                // for each Name, which requires a string "Name" column.
                                if (LicenseType == EvalTypeEnum.Eval && (exportType == ExportType.TreenodeList || exportType == ExportType.TreenodeLibrary))
                                {
                                    exportDataTable = exportDataTable.AsEnumerable().GroupBy(r => r.Field<string>("Name")).Select(g => g.First()).CopyToDataTable();
                                }
                                int letterIndex = 0;
                                string[] columnLetters = new string[exportDataTable.Columns.Count];
                                foreach (var hedaer in exportDataTable.Columns)
                                {
                                    columnLetters[letterIndex] = GetExcelAlphaString(letterIndex);
                                    letterIndex++;
                                }
                                for (int j = 0; j <= exportDataTable.Columns.Count - 1; j++)
                                {
                                    // A caption with commas is split, each part goes through
                                    // WordUtils.SplitCamelCase, and the parts are joined with
                                    // ",\n" so that each part sits on its own line inside the
                                    // header cell.
                                    string[] columns = exportDataTable.Columns[j].Caption.ToString().Split(',');
                                    string headerCaption = "";
                                    int size = columns.Length;
                                    int flag = 0;
                                    foreach (string column in columns)
                                    {
                                        if (flag == 0)
                                        {
                                            headerCaption = WordUtils.SplitCamelCase(column);
                                        }
                                        else
                                        {
                                            headerCaption += ",\n" + WordUtils.SplitCamelCase(column);
                                        }
                                        flag++;
                                    }
                                    // Wide comparison tables get merged "Entity 1" and "Entity 2"
                                    // labels above the columns. For site collections and lists
                                    // with at least 9 columns, Entity 2 starts at half the count,
                                    // so 10 columns put it at column 5.
                                    if (exportType == ExportType.SitecollectionSummaryExport && exportDataTable.Columns.Count >= 9)
                                    {
                                        if (j == 0)
                                        {
                                            InsertMergedCell(1, 0, "Entity 1", ref writer, 1);
                                        }
                                        if (j == (exportDataTable.Columns.Count / 2))
                                        {
                                            InsertMergedCell(1, j, "Entity 2", ref writer, 1);
                                        }

                                    }
                                    else
                                    {
                                        if (exportType == ExportType.ListSummaryExport && exportDataTable.Columns.Count >= 9)
                                        {
                                            if (j == 0)
                                            {
                                                InsertMergedCell(1, 0, "Entity 1", ref writer, 1);
                                            }
                                            if (j == (exportDataTable.Columns.Count / 2))
                                            {
                                                InsertMergedCell(1, j, "Entity 2", ref writer, 1);
                                            }
                                        }
                                        else if (exportType == ExportType.WebapplicationSummaryExport && exportDataTable.Columns.Count >= 6)
                                        {
                                            if (j == 0)
                                            {
                                                InsertMergedCell(1, 0, "Entity 1", ref writer, 1);
                                            }
                                            if (j == (exportDataTable.Columns.Count / 2) + 1)
                                            {
                                                InsertMergedCell(1, j, "Entity 2", ref writer, 1);
                                            }

                                        }
                                    }
                                    // Every header cell goes on row 4 whatever the summary blocks
                                    // above occupy, and data rows follow from row 5.
                                    InsertCell(GetExcelAlphaString(j) + 4, headerCaption, ref writer, 1);
                                }

                                #region "extracted out of while loop"

                                int FC = exportDataTable.Columns.Count;
                                int rowCount = 5;


                                startrowCount = startrowCount + 2;

                                // The filter range always ends at row 100; with the
                                // empty-dictionary start of 9 and five columns it reads "A9:E100".
                                filter = new AutoFilter() { Reference = columnLetters.First().ToString() + startrowCount + ":" + columnLetters.Last().ToString() + "100" };

                                double number = 0;
                                double number3 = 0;
                                for (int count = 0; count < columnCount; count++)
                                {
                                    #region Inserting Data to excel

                                    writer.WriteStartElement(new Row() { RowIndex = (UInt32)rowCount });
                                    for (int i = 0; i < FC; i++)
                                    {
                                        string cellValue = exportDataTable.Rows[count][i].ToString();
                                        number = 0;

                                        if (i == 0)
                                        {
                                            number3 = 1;
                                            if (cellValue != "")
                                            {
                                                try
                                                {
                                                    number = Convert.ToDouble(cellValue) + 1;

                                                    number3 = number;
                                                }
                                                catch (Exception)
                                                {
                                                }
                                            }
                                            cellValue = number.ToString();
                                            InsertCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                                        }
                                        else
                                        {
                                            // Both branches write a text cell, so every column
                                            // after the first is stored as text whether or not it
                                            // parses as a number.
                                            if (double.TryParse(cellValue, out number))
                                            {
                                                InsertCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                                            }
                                            else
                                            {
                                                InsertCell(columnLetters[i] + rowCount.ToString(), cellValue, ref writer, 0);
                                            }
                                        }
                                    }
                                    rowCount++;
                                    writer.WriteEndElement();

                                    #endregion

                                }

                            }
                            #endregion
                            #endregion

                            writer.WriteEndElement();
                            if (filter != null)
                            {
                                writer.WriteStartElement(filter);
                                writer.WriteEndElement();
                            }

                            // Merge cells are written after the auto filter because mergeCells
                            // follows autoFilter in the worksheet schema; Count carries the number
                            // of entries.
                            if (hyperlinkReferences != null)
                            {
                                if(hyperlinkReferences.Count != 0)
                                {
                                    writer.WriteStartElement(new MergeCells()
                                    {
                                        Count = (uint)hyperlinkReferences.Count
                                    });
                                    hyperlinkReferences.ForEach(item => writer.WriteElement(new MergeCell()
                                    {
                                        Reference = item
                                    }));
                                    writer.WriteEndElement();
                                }                               
                            }
                            writer.Close();

                            // The document is saved here and closed when the using block ends. An
                            // error before this point is swallowed, and the file is then left
                            // without a saved workbook.
                            spreadsheetDocument.WorkbookPart.Workbook.Save();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }
        #endregion
        #region Count
        /// <summary>
        /// Pairs names with values by index. The loop runs over value.Count, so statistics needs at
        /// least that many entries. A name already present makes Dictionary.Add throw, and the
        /// pairs added before that stay in the dictionary.
        /// </summary>
        public void AddStatisticsDictionary(List<string> statistics, List<int?> value)
        {
            for (int i = 0; i < value.Count; i++)
            {
                this.statisticsdictionary.Add(statistics[i], value[i]);
            }
        }
        /// <summary>
        /// Same index pairing as AddStatisticsDictionary: value.Count sets the length, and a
        /// duplicate label throws partway through, leaving the earlier pairs in summarydictionary.
        /// </summary>
        public void AddSummaryDictionary(List<string> statistics, List<string> value)
        {
            for (int i = 0; i < value.Count; i++)
            {
                this.summarydictionary.Add(statistics[i], value[i]);
            }
        }
        #endregion
    }
}
