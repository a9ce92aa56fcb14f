namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using Pelvera.SPInsight.Core.Common;
    using Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// The state that the constructors set and the export pieces read (the job, the node, the
    /// target file, the status indicator, the colours), the one database context the pieces reach
    /// under their several names, and the cell writers they call.
    /// </summary>
    public partial class XlsxExporter
    {
        internal IStatusIndicator indicator;
        internal string connectionString;
        public string excelFileName;
        internal int jobId;
        internal SPTreeNodeType _nodeType;
        internal ExportType exportType;
        internal bool IsContainer;
        internal int? uniqueId;
        internal int? parentUniqueId;
        internal bool IsTreeStructure;
        public EvalTypeEnum LicenseType;
        internal string headerColor;
        internal string rowColor;
        internal uint sheetId = 1;
        internal uint currentSheetId = 1;
        internal CancellationTokenSource cts = new CancellationTokenSource();

        /// <summary>The data rows a sheet takes before the export goes on in a new sheet (Excel holds 1,048,576 rows).</summary>
        internal const int MaxRowsPerSheet = 1000000;

        private SharePointContext sharePointContext;

        /// <summary>The product database of this export, opened on first use.</summary>
        internal SharePointContext dbContext
        {
            get { return sharePointContext ?? (sharePointContext = new SharePointContext(connectionString)); }
        }

        internal SharePointContext contentdbcontext { get { return dbContext; } }
        internal SharePointContext dockitDBContext { get { return dbContext; } }
        internal SharePointContext _SPInsightDB { get { return dbContext; } }
        internal SharePointContext reportContext { get { return dbContext; } }

        #region Cell writers

        private static void WriteCellValue(string reference, string value, CellValues type, ref OpenXmlWriter writer, int styleIndex)
        {
            writer.WriteElement(new Cell
            {
                CellReference = reference,
                CellValue = new CellValue(value ?? string.Empty),
                DataType = type,
                StyleIndex = (uint)styleIndex
            });
        }

        private static void InsertCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.String, ref writer, styleIndex);
        }

        private static void WriteTextCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.String, ref writer, styleIndex);
        }

        private static void CreateExcelCells(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.String, ref writer, styleIndex);
        }

        private static void CreateTextCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.String, ref writer, styleIndex);
        }

        private static void ConstructCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.String, ref writer, styleIndex);
        }

        private static void ConstructNumberCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.Number, ref writer, styleIndex);
        }

        private static void InsertNumberCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.Number, ref writer, styleIndex);
        }

        private static void CreateExcelNumericCells(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.Number, ref writer, styleIndex);
        }

        private static void WriteNumericCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.Number, ref writer, styleIndex);
        }

        private static void CreateNumericCell(string reference, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(reference, value, CellValues.Number, ref writer, styleIndex);
        }

        /// <summary>The text of a heading that spans several columns, written at its first cell.</summary>
        private static void InsertMergedCell(int rowIndex, int columnIndex, string value, ref OpenXmlWriter writer, int styleIndex)
        {
            WriteCellValue(ExcelColumnIndexToName(columnIndex) + rowIndex, value, CellValues.String, ref writer, styleIndex);
        }

        /// <summary>A row of text cells, one per value, in the order given.</summary>
        private static Row CreateRow(List<string> values, Action<string> status)
        {
            Row row = new Row();
            foreach (string value in values)
            {
                row.Append(new Cell { CellValue = new CellValue(value ?? string.Empty), DataType = CellValues.String });
            }
            return row;
        }

        #endregion

        #region Column letters

        /// <summary>The letters of a zero-based column index: 0 gives A, 25 Z, 26 AA.</summary>
        private static string ExcelColumnIndexToName(int index)
        {
            StringBuilder name = new StringBuilder();
            int value = index + 1;
            while (value > 0)
            {
                int remainder = (value - 1) % 26;
                name.Insert(0, (char)('A' + remainder));
                value = (value - 1) / 26;
            }
            return name.ToString();
        }

        private static string GetExcelAlphaString(int index)
        {
            return ExcelColumnIndexToName(index);
        }

        private static string GetCharFromNumber(int index)
        {
            return ExcelColumnIndexToName(index);
        }

        private static string ExcelColumnFromNumber(int index)
        {
            return ExcelColumnIndexToName(index);
        }

        private static string GetColumnName(int index)
        {
            return ExcelColumnIndexToName(index);
        }

        #endregion
            #region Summary pages

        /// <summary>The summary page of an export that can be cancelled: stops before writing once cancelled.</summary>
        public async System.Threading.Tasks.Task CreateSummaryPage(string worksheetName, DataTableReader dataReader, Dictionary<string, int?> statisticsDict, Dictionary<string, string> summaryDict, CancellationToken cts, Action<string> shownotification)
        {
            cts.ThrowIfCancellationRequested();
            await CreateSummaryPage(worksheetName, dataReader, statisticsDict, summaryDict, shownotification);
        }

        public System.Threading.Tasks.Task CreateSummaryPage(string worksheetName, DataTableReader dataReader, Dictionary<string, int?> statisticsDict, Dictionary<string, string> summaryDict, CancellationTokenSource cts, Action<string> shownotification)
        {
            return CreateSummaryPage(worksheetName, dataReader, statisticsDict, summaryDict, cts.Token, shownotification);
        }

        #endregion

        #region Sheets from tables

        /// <summary>
        /// Writes a table to a sheet: the headers (renamed through headers where given) on the row
        /// after startRow, then one row per record, as many as the evaluation limits of the other
        /// writers here let out. Without a workbook, it creates excelFileName holding this one sheet.
        /// </summary>
        internal void CreateWorksheet_SQL(string worksheetName, uint sheetId, ref WorkbookPart workbookPart, int startRow, ref WorksheetPart worksheetPart, DataTable table, Dictionary<string, string> headers, EvalTypeEnum licenseType = EvalTypeEnum.Eval)
        {
            SpreadsheetDocument document = null;
            if (workbookPart == null)
            {
                document = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook);
                workbookPart = document.AddWorkbookPart();
                workbookPart.Workbook = new Workbook();
            }
            if (worksheetPart == null)
            {
                worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                Sheets sheets = workbookPart.Workbook.Sheets ?? workbookPart.Workbook.AppendChild(new Sheets());
                sheets.Append(new Sheet { Id = workbookPart.GetIdOfPart(worksheetPart), SheetId = sheetId, Name = worksheetName });
            }
            SheetData sheetData = new SheetData();
            uint rowIndex = (uint)startRow + 1;
            Row headerRow = new Row { RowIndex = rowIndex };
            for (int i = 0; i < table.Columns.Count; i++)
            {
                string caption = table.Columns[i].Caption;
                string header;
                if (headers != null && headers.TryGetValue(caption, out header))
                {
                    caption = header;
                }
                headerRow.Append(new Cell { CellReference = ExcelColumnIndexToName(i) + rowIndex, CellValue = new CellValue(caption), DataType = CellValues.String });
            }
            sheetData.Append(headerRow);
            int recordLimit = int.MaxValue;
            if (Product.EvalType != EvalTypeEnum.Eval && AgentLicenseType == EvalTypeEnum.Eval)
                recordLimit = Product.RecordCount > 0 ? Product.RecordCount : Product.MinRecordCount;
            else if ((Product.EvalType == EvalTypeEnum.Eval || AgentLicenseType == EvalTypeEnum.Eval) && Product.RecordCount > 0)
                recordLimit = Product.RecordCount;
            foreach (DataRow record in table.Rows.Cast<DataRow>().Take(recordLimit))
            {
                rowIndex++;
                Row row = new Row { RowIndex = rowIndex };
                for (int i = 0; i < table.Columns.Count; i++)
                {
                    row.Append(new Cell { CellReference = ExcelColumnIndexToName(i) + rowIndex, CellValue = new CellValue(Convert.ToString(record[i])), DataType = CellValues.String });
                }
                sheetData.Append(row);
            }
            worksheetPart.Worksheet = new Worksheet(sheetData);
            if (document != null)
            {
                workbookPart.Workbook.Save();
                document.Close();
            }
        }

        #endregion
    }
}
