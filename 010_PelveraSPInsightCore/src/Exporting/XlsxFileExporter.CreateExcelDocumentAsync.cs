/*
 * Builds a one-sheet spreadsheet at excelFileName. For scope 0 it first copies every record of the
 * SQL reader into the sheet under a title cell and a header row. For any scope it then loads the
 * job's farm, web applications, site collections, webs and lists through SharePointContext and
 * sums their child collections. Those totals fill a label-and-count table in columns C and D;
 * which labels appear depends on scope, and several appear only when their total is above zero.
 * FilterOutGivenData supplies the column part of each data cell reference, and StyleIndex values
 * refer to formats built by CreateStylesheet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Data;
using System.Data.SqlClient;
using DocumentFormat.OpenXml;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Writes the workbook to excelFileName. Scope 0 writes the reader's rows and then a
        /// statistics table starting at row 20 or below the data; any other scope writes only the statistics table
        /// starting at row 3. Scope values outside 0, 1 and 2 produce an empty statistics table.
        /// </summary>
        public async Task CreateExcelDocumentAsync(SqlDataReader dataReader, int scope, string jobId)
        {
            // Create runs before the try, so if it throws there is no document yet, and neither
            // the catch nor the finally below runs.
            SpreadsheetDocument spreadsheet = SpreadsheetDocument.Create(excelFileName, SpreadsheetDocumentType.Workbook);
            try
            {
                // Add a WorkbookPart to the document.
                WorkbookPart workbookpart = spreadsheet.AddWorkbookPart();
                workbookpart.Workbook = new Workbook();
                // Add a WorksheetPart to the WorkbookPart.
                WorksheetPart worksheetPart = workbookpart.AddNewPart<WorksheetPart>();
                // The worksheet starts with one empty SheetData element. Every row this method
                // writes is appended to that element, which is read back below as sheetData.
                worksheetPart.Worksheet = new Worksheet(new SheetData());
                // Add Sheets to the Workbook.
                Sheets sheets = spreadsheet.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());

                // Append a new worksheet and associate it with the workbook.
                Sheet sheet = new Sheet()
                {
                    Id = spreadsheet.WorkbookPart.GetIdOfPart(worksheetPart),
                    SheetId = 1,
                    Name = "Farm"
                };
                // The sheet entry points at the worksheet part through the relationship id from
                // GetIdOfPart. With SheetId 1 and the name "Farm", it is the only sheet the
                // workbook gets.
                sheets.Append(sheet);

                // SetColumnWidth is called for column indexes 2, 3 and 4, each with width 35. The
                // statistics table further down writes its labels and counts to columns C and D.
                SetColumnWidth(worksheetPart.Worksheet, 2, 35d);
                SetColumnWidth(worksheetPart.Worksheet, 3, 35d);
                SetColumnWidth(worksheetPart.Worksheet, 4, 35d);

                SheetData sheetData = worksheetPart.Worksheet.GetFirstChild<SheetData>();

                // The stylesheet part is added before any cell is built. StyleIndex 1, 2 and 3 on
                // the cells below index the cell formats of the stylesheet that CreateStylesheet
                // returns. A cell with no StyleIndex uses format 0.
                WorkbookStylesPart stylesPart = spreadsheet.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                stylesPart.Stylesheet = CreateStylesheet();
                stylesPart.Stylesheet.Save();

                // countRows is the next one-based sheet row to write. Starting at 3 means that in
                // scope 0, row 1 holds the title, row 2 stays empty and row 3 takes the header.
                int countRows = 3;
                double pdblDouble = 0d;
                long number = 0L;
                string cellText = "";

                // Only scope 0 reads dataReader. Every other scope leaves the reader untouched and
                // goes straight to the statistics table.
                if (scope == 0)
                {
                    int fieldCount = dataReader.FieldCount;
                    string[] cname = new string[fieldCount];
                    for (int l = 0; l < fieldCount; l++)
                    {
                        cname[l] = FilterOutGivenData(l);
                    }

                    // The title is a single cell at C1 with StyleIndex 1. It is written even when
                    // the reader returns no records.
                    Row r = new Row() { RowIndex = 1 };
                    cellText = "Genc2Report";
                    Cell rCell = new Cell()
                    { CellValue = new CellValue(cellText), CellReference = "C1", DataType = CellValues.String, StyleIndex = 1 };
                    r.AppendChild<Cell>(rCell);
                    sheetData.AppendChild<Row>(r);

                    // Each ReadAsync moves to the next record, and the loop ends when the reader
                    // has none left. countRows is then the first free row after the data.
                    while (await dataReader.ReadAsync())
                    {
                        // Header row is written before the first data row
                        if (countRows == 3)
                        {
                            // countRows equals 3 only before the first record, because it is
                            // incremented right after the header. So the header is written once,
                            // and only when the reader returns at least one record.
                            Row headerRow = new Row() { RowIndex = (uint)countRows };
                            for (int i = 0; i < fieldCount; i++)
                            {
                                // Header texts are the reader's column names, in field order. Each
                                // cell reference joins FilterOutGivenData(i) with the row number,
                                // so every reference on this row ends in 3.
                                cellText = dataReader.GetName(i).ToString();
                                Cell headerCell = new Cell()
                                { CellValue = new CellValue(cellText), CellReference = FilterOutGivenData(i) + countRows, DataType = CellValues.String, StyleIndex = 1 };
                                headerRow.AppendChild<Cell>(headerCell);
                            }
                            sheetData.AppendChild<Row>(headerRow);
                            countRows++;
                        }

                        // By this point countRows is at least 3, so every record reaches this
                        // block. On the first record it writes row 4, just below the header.
                        if (countRows > 1)
                        {
                            Row row = new Row() { RowIndex = (uint)countRows };
                            for (int i = 0; i < fieldCount; i++)
                            {
                                // A DBNull value turns into an empty string, which both TryParse
                                // calls reject. A NULL column therefore becomes an empty String
                                // cell.
                                cellText = dataReader.GetValue(i).ToString();
                                pdblDouble = 0d;
                                // Data rows alternate formatting by sheet row number. Even rows
                                // (4, 6, …) get no StyleIndex, and odd rows (5, 7, …) get
                                // StyleIndex 2. So the first record lands on row 4 unstyled and
                                // the second on row 5 styled.
                                if (countRows % 2 == 0)
                                {
                                    // double.TryParse reads the text with the current culture, and
                                    // the value is then written back in invariant form. For
                                    // example, "42" parses to 42 and is stored as the Number value
                                    // "42". Text that parses as neither type keeps its original
                                    // characters in a String cell.
                                    if (double.TryParse(cellText, out pdblDouble) || long.TryParse(cellText, out number))
                                    {
                                        // The invariant culture gives the '.' decimal separator
                                        // that a Number cell expects in the file.
                                        cellText = pdblDouble.ToString(CultureInfo.InvariantCulture);
                                        // Numeric cells on even rows carry no StyleIndex, so they
                                        // take the stylesheet's default format.
                                        Cell col = new Cell()
                                        { CellValue = new CellValue(cellText), CellReference = FilterOutGivenData(i) + countRows, DataType = CellValues.Number };
                                        row.AppendChild<Cell>(col);
                                    }
                                    else
                                    {
                                        // Text is stored directly in the cell's CellValue with
                                        // DataType String. This method never adds a shared-string
                                        // table to the workbook.
                                        Cell col = new Cell()
                                        { CellValue = new CellValue(cellText), CellReference = FilterOutGivenData(i) + countRows, DataType = CellValues.String };
                                        row.AppendChild<Cell>(col);
                                    }
                                }
                                else if (double.TryParse(cellText, out pdblDouble) || long.TryParse(cellText, out number))
                                {
                                    // Odd rows repeat the same parse and invariant conversion as
                                    // even rows. The only difference is StyleIndex 2 on the Number
                                    // cell.
                                    cellText = pdblDouble.ToString(CultureInfo.InvariantCulture);
                                    Cell col = new Cell()
                                    { CellValue = new CellValue(cellText), CellReference = FilterOutGivenData(i) + countRows, DataType = CellValues.Number, StyleIndex = 2 };
                                    row.AppendChild<Cell>(col);
                                }
                                else
                                {
                                    // Odd-row text cells also take StyleIndex 2, so every cell in
                                    // an odd row shares one format.
                                    Cell col = new Cell()
                                    { CellValue = new CellValue(cellText), CellReference = FilterOutGivenData(i) + countRows, DataType = CellValues.String, StyleIndex = 2 };
                                    row.AppendChild<Cell>(col);
                                }
                            }
                            // Rows are appended in ascending RowIndex order (header 3, then data
                            // from 4), the order the spreadsheet format expects.
                            sheetData.AppendChild<Row>(row);
                            // Worked example: with five records, the header is row 3, data fills
                            // rows 4 to 8, and countRows ends at 9, which the Math.Max below
                            // raises to 20. With no records, countRows stays 3 and also becomes
                            // 20.
                            countRows++;
                        }
                    }

                    // Moves the statistics table to row 20, or to the first free row when the
                    // data rows already reach row 20.
                    countRows = Math.Max(countRows, 20);
                }
                else
                {
                    // Non-zero scopes start the statistics table at row 3, so rows 1 and 2 of the
                    // sheet stay empty.
                    countRows = 3;
                }

                // Labels go in column C and counts in column D. Concatenating one of these chars
                // with countRows.ToString() below yields references such as "C20" and "D20".
                char celng = 'C';
                char celngg = 'D';

                // connectionString comes from the exporter, and every query below filters on the
                // same jobId.
                SharePointContext context = new SharePointContext(connectionString);

                // FirstOrDefault returns null when no farm matches jobId; scope 0 then counts 0
                // farm parts.
                Farm farm = context.Farms.Where(m => m.JobId == jobId).FirstOrDefault();

                // Content databases and web application features are totalled over all web
                // applications of the job. For example, two web applications holding 3 and 2
                // content databases give ContentDBCount 5.
                List<WebApplication> webapps = context.WebApplications.Where(m => m.JobId == jobId).ToList();
                int? ContentDBCount = 0;
                int? FeatureCount = 0;
                foreach (var webApp in webapps)
                {
                    ContentDBCount += webApp.ContentDBs.Count;
                    FeatureCount += webApp.Features.Count;
                }

                // Custom list templates, custom web templates and site solutions are summed over
                // the job's site collections. Each of these three totals decides below whether its
                // entry appears at all.
                List<SiteCollection> siteCollections = context.SiteCollections.Where(m => m.JobId == jobId).ToList();
                int CustomListTemplateCount = 0;
                int CustomWebTemplateCount = 0;
                int SiteSolutionsCount = 0;
                foreach (var site in siteCollections)
                {
                    CustomListTemplateCount += site.CustomListTemplates.Count;
                    CustomWebTemplateCount += site.CustomWebTemplates.Count;
                    SiteSolutionsCount += site.SiteSolutions.Count;
                }

                // WebListCount, the sum of each web's Lists, is the value reported as "Lists and
                // Libraries". The job's own Lists query further down supplies only the per-list
                // child totals.
                List<Web> Webs = context.Webs.Where(m => m.JobId == jobId).ToList();
                int WebFeatureCount = 0;
                int WebFieldsCount = 0;
                int WebGroupsCount = 0;
                int WebContentTypesCount = 0;
                int WebListCount = 0;
                foreach (var web in Webs)
                {
                    WebFeatureCount += web.WebFeatures.Count;
                    WebFieldsCount += web.WebFields.Count;
                    WebGroupsCount += web.WebGroups.Count;
                    WebContentTypesCount += web.WebContentTypes.Count;
                    WebListCount += web.Lists.Count();
                }

                // Seven list-level totals are summed over every list with this jobId. Five of them
                // (event receivers, views, workflow associations, user custom actions and forms)
                // produce an entry only when non-zero.
                List<List> lists = context.Lists.Where(m => m.JobId == jobId).ToList();
                int ListContentTypeCount = 0;
                int ListFieldsCount = 0;
                int ListEventReceiversCount = 0;
                int ListViewsCount = 0;
                int ListWorkflowAssociationCount = 0;
                int ListUserCustomActionsCount = 0;
                int ListFormsCount = 0;
                foreach (var list in lists)
                {
                    ListContentTypeCount += list.ListContentTypes.Count();
                    ListFieldsCount += list.ListFields.Count();
                    ListEventReceiversCount += list.ListEventReceivers.Count();
                    ListViewsCount += list.ListViews.Count();
                    ListWorkflowAssociationCount += list.ListWorkflowAssociations.Count();
                    ListUserCustomActionsCount += list.ListUserCustomActions.Count();
                    ListFormsCount += list.ListForms.Count();
                }

                // ReportList holds labels and ReportCount the matching counts. Every case adds to
                // both in the same order and under the same conditions, so index l of one always
                // pairs with index l of the other.
                var ReportList = new List<string>();
                var ReportCount = new List<int?>();

                // Scope 0 reports farm, web application, site and list totals. Scope 1 drops the
                // four farm entries. Scope 2 also drops web applications, content databases and
                // web application features. Any other scope adds nothing, so no statistics rows
                // are written.
                switch (scope)
                {
                    case 0:
                        // "Statistics" always comes first, paired with a placeholder 0, and
                        // becomes the table's header row. Scope 0 has 17 fixed entries plus up to
                        // 8 optional ones, giving 17 to 25 rows.
                        ReportList.Add("Statistics");
                        ReportList.Add("Feature Definitions");
                        ReportList.Add("Servers");
                        ReportList.Add("Services");
                        ReportList.Add("Farm Solutions");
                        ReportList.Add("Web Applications");
                        ReportList.Add("Content Databases");
                        ReportList.Add("Web Application Features");
                        ReportList.Add("Site Collections");
                        // Each optional label depends only on whether its total is positive. The
                        // identical test guards the matching ReportCount.Add further down, which
                        // keeps both lists the same length.
                        if (CustomListTemplateCount > 0)
                            ReportList.Add("List Templates");
                        if (CustomWebTemplateCount > 0)
                            ReportList.Add("Web Templates");
                        if (SiteSolutionsCount > 0)
                            ReportList.Add("Site Solutions");
                        ReportList.Add("Sites");
                        ReportList.Add("Site Features");
                        ReportList.Add("Site Columns");
                        ReportList.Add("Groups");
                        ReportList.Add("Site Content Types");
                        ReportList.Add("Lists and Libraries");
                        ReportList.Add("List Content Types");
                        ReportList.Add("List Columns");
                        if (ListEventReceiversCount > 0)
                            ReportList.Add("List Event Recievers");
                        if (ListViewsCount > 0)
                            ReportList.Add("List Views");
                        if (ListWorkflowAssociationCount > 0)
                            ReportList.Add("List Workflow Association");
                        if (ListUserCustomActionsCount > 0)
                            ReportList.Add("List User CustomerAction");
                        if (ListFormsCount > 0)
                            ReportList.Add("List Forms");

                        ReportCount.Add(0);
                        ReportCount.Add(farm?.FeatureDefinitions.Count() ?? 0);
                        ReportCount.Add(farm?.Servers.Count() ?? 0);
                        ReportCount.Add(farm?.Services.Count() ?? 0);
                        ReportCount.Add(farm?.FarmSolutions.Count() ?? 0);
                        ReportCount.Add(webapps.Count());
                        ReportCount.Add(ContentDBCount);
                        ReportCount.Add(FeatureCount);
                        ReportCount.Add(siteCollections.Count());
                        if (CustomListTemplateCount > 0)
                            ReportCount.Add(CustomListTemplateCount);
                        if (CustomWebTemplateCount > 0)
                            ReportCount.Add(CustomWebTemplateCount);
                        if (SiteSolutionsCount > 0)
                            ReportCount.Add(SiteSolutionsCount);
                        ReportCount.Add(Webs.Count());
                        ReportCount.Add(WebFeatureCount);
                        ReportCount.Add(WebFieldsCount);
                        ReportCount.Add(WebGroupsCount);
                        ReportCount.Add(WebContentTypesCount);
                        ReportCount.Add(WebListCount);
                        ReportCount.Add(ListContentTypeCount);
                        ReportCount.Add(ListFieldsCount);
                        if (ListEventReceiversCount > 0)
                            ReportCount.Add(ListEventReceiversCount);
                        if (ListViewsCount > 0)
                            ReportCount.Add(ListViewsCount);
                        if (ListWorkflowAssociationCount > 0)
                            ReportCount.Add(ListWorkflowAssociationCount);
                        if (ListUserCustomActionsCount > 0)
                            ReportCount.Add(ListUserCustomActionsCount);
                        if (ListFormsCount > 0)
                            ReportCount.Add(ListFormsCount);
                        break;
                    case 1:
                        // Scope 1 has 13 fixed entries plus up to 8 optional ones, giving 13 to 21
                        // rows.
                        ReportList.Add("Statistics");
                        ReportList.Add("Web Applications");
                        ReportList.Add("Content Databases");
                        ReportList.Add("Web Application Features");
                        ReportList.Add("Site Collections");
                        if (CustomListTemplateCount > 0)
                            ReportList.Add("List Templates");
                        if (CustomWebTemplateCount > 0)
                            ReportList.Add("Web Templates");
                        if (SiteSolutionsCount > 0)
                            ReportList.Add("Site Solutions");
                        ReportList.Add("Sites");
                        ReportList.Add("Site Features");
                        ReportList.Add("Site Columns");
                        ReportList.Add("Groups");
                        ReportList.Add("Site Content Types");
                        ReportList.Add("Lists and Libraries");
                        ReportList.Add("List Content Types");
                        ReportList.Add("List Columns");
                        if (ListEventReceiversCount > 0)
                            ReportList.Add("List Event Recievers");
                        if (ListViewsCount > 0)
                            ReportList.Add("List Views");
                        if (ListWorkflowAssociationCount > 0)
                            ReportList.Add("List Workflow Association");
                        if (ListUserCustomActionsCount > 0)
                            ReportList.Add("List User CustomerAction");
                        if (ListFormsCount > 0)
                            ReportList.Add("List Forms");

                        ReportCount.Add(0);
                        ReportCount.Add(webapps.Count());
                        ReportCount.Add(ContentDBCount);
                        ReportCount.Add(FeatureCount);
                        ReportCount.Add(siteCollections.Count());
                        if (CustomListTemplateCount > 0)
                            ReportCount.Add(CustomListTemplateCount);
                        if (CustomWebTemplateCount > 0)
                            ReportCount.Add(CustomWebTemplateCount);
                        if (SiteSolutionsCount > 0)
                            ReportCount.Add(SiteSolutionsCount);
                        ReportCount.Add(Webs.Count());
                        ReportCount.Add(WebFeatureCount);
                        ReportCount.Add(WebFieldsCount);
                        ReportCount.Add(WebGroupsCount);
                        ReportCount.Add(WebContentTypesCount);
                        ReportCount.Add(WebListCount);
                        ReportCount.Add(ListContentTypeCount);
                        ReportCount.Add(ListFieldsCount);
                        if (ListEventReceiversCount > 0)
                            ReportCount.Add(ListEventReceiversCount);
                        if (ListViewsCount > 0)
                            ReportCount.Add(ListViewsCount);
                        if (ListWorkflowAssociationCount > 0)
                            ReportCount.Add(ListWorkflowAssociationCount);
                        if (ListUserCustomActionsCount > 0)
                            ReportCount.Add(ListUserCustomActionsCount);
                        if (ListFormsCount > 0)
                            ReportCount.Add(ListFormsCount);
                        break;
                    case 2:
                        // Scope 2 has 10 fixed entries plus up to 8 optional ones. With every
                        // optional total at 0, the table fills rows 3 to 12.
                        ReportList.Add("Statistics");
                        ReportList.Add("Site Collections");
                        if (CustomListTemplateCount > 0)
                            ReportList.Add("List Templates");
                        if (CustomWebTemplateCount > 0)
                            ReportList.Add("Web Templates");
                        if (SiteSolutionsCount > 0)
                            ReportList.Add("Site Solutions");
                        ReportList.Add("Sites");
                        ReportList.Add("Site Features");
                        ReportList.Add("Site Columns");
                        ReportList.Add("Groups");
                        ReportList.Add("Site Content Types");
                        ReportList.Add("Lists and Libraries");
                        ReportList.Add("List Content Types");
                        ReportList.Add("List Columns");
                        if (ListEventReceiversCount > 0)
                            ReportList.Add("List Event Recievers");
                        if (ListViewsCount > 0)
                            ReportList.Add("List Views");
                        if (ListWorkflowAssociationCount > 0)
                            ReportList.Add("List Workflow Association");
                        if (ListUserCustomActionsCount > 0)
                            ReportList.Add("List User CustomerAction");
                        if (ListFormsCount > 0)
                            ReportList.Add("List Forms");

                        ReportCount.Add(0);
                        ReportCount.Add(siteCollections.Count());
                        if (CustomListTemplateCount > 0)
                            ReportCount.Add(CustomListTemplateCount);
                        if (CustomWebTemplateCount > 0)
                            ReportCount.Add(CustomWebTemplateCount);
                        if (SiteSolutionsCount > 0)
                            ReportCount.Add(SiteSolutionsCount);
                        ReportCount.Add(Webs.Count());
                        ReportCount.Add(WebFeatureCount);
                        ReportCount.Add(WebFieldsCount);
                        ReportCount.Add(WebGroupsCount);
                        ReportCount.Add(WebContentTypesCount);
                        ReportCount.Add(WebListCount);
                        ReportCount.Add(ListContentTypeCount);
                        ReportCount.Add(ListFieldsCount);
                        if (ListEventReceiversCount > 0)
                            ReportCount.Add(ListEventReceiversCount);
                        if (ListViewsCount > 0)
                            ReportCount.Add(ListViewsCount);
                        if (ListWorkflowAssociationCount > 0)
                            ReportCount.Add(ListWorkflowAssociationCount);
                        if (ListUserCustomActionsCount > 0)
                            ReportCount.Add(ListUserCustomActionsCount);
                        if (ListFormsCount > 0)
                            ReportCount.Add(ListFormsCount);
                        break;
                }

                // Labels are distinct within each case, so Add never meets a duplicate key. The
                // loop bound ReportCount.Count equals ReportList.Count because the two lists are
                // filled together.
                Dictionary<string, int?> QuoteReport = new Dictionary<string, int?>();
                for (int l = 0; l < ReportCount.Count; l++)
                {
                    QuoteReport.Add(ReportList[l], ReportCount[l]);
                }

                // Each dictionary entry becomes one sheet row, in the dictionary's enumeration
                // order, starting at countRows and moving down one row per entry.
                foreach (var value in QuoteReport)
                {
                    Row row = new Row() { RowIndex = (uint)countRows };
                    cellText = value.Key.ToString();
                    // The nullable count's ToString gives its digits; for example, 5 gives "5",
                    // which becomes the Number cell's value.
                    string intvalue = value.Value.ToString();
                    Cell cell;
                    Cell cell2;
                    // The entry whose label equals the first label, "Statistics", becomes the
                    // header row. It writes the label and the literal "Count" as StyleIndex 1
                    // strings, and its placeholder 0 never reaches the sheet.
                    if (cellText == ReportList[0])
                    {
                        cell = new Cell()
                        { CellValue = new CellValue(cellText), CellReference = celng + countRows.ToString(), DataType = CellValues.String, StyleIndex = 1 };
                        cell2 = new Cell()
                        { CellValue = new CellValue("Count"), CellReference = celngg + countRows.ToString(), DataType = CellValues.String, StyleIndex = 1 };
                    }
                    else
                    {
                        // Every other entry writes its label as an unstyled String in column C and
                        // its count as a Number with StyleIndex 3 in column D.
                        cell = new Cell()
                        { CellValue = new CellValue(cellText), CellReference = celng + countRows.ToString(), DataType = CellValues.String };
                        cell2 = new Cell()
                        { CellValue = new CellValue(intvalue), CellReference = celngg + countRows.ToString(), DataType = CellValues.Number, StyleIndex = 3 };
                    }
                    row.AppendChild<Cell>(cell);
                    row.AppendChild<Cell>(cell2);

                    sheetData.AppendChild<Row>(row);
                    countRows++;
                }

                // Workbook.Save runs only on the success path; the catch below closes the document
                // without calling it.
                spreadsheet.WorkbookPart.Workbook.Save();
                spreadsheet.Close();
            }
            catch (Exception)
            {
                // On failure the document is closed first, and the bare throw then rethrows the
                // same exception with its original stack trace.
                spreadsheet.Close();
                throw;
            }
            finally
            {
                // The finally block runs after either path and also disposes the document.
                if (spreadsheet != null)
                    ((IDisposable)spreadsheet).Dispose();
            }
        }
    }
}
