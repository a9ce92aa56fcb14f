/*
 * Adds one worksheet to an existing .xlsx workbook, filling it with SharePoint inventory totals
 * for the current job and the rows of a SQL query. All totals are counted through an entity
 * context before the workbook is opened. A switch on the sheet name then picks which labels and
 * totals to show and the row where the query header goes. Rows are written top-down: a title and a
 * back link to the Summary sheet, the totals from row 4, a Details heading, one blank row, then
 * the header and data with an autofilter. The read loop writes the header only when the running
 * row reaches the chosen row. Cancellation is checked before the sheet is created and before each
 * record.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// sheetId becomes the new sheet's SheetId, and worksheetName is both its tab name and the
        /// switch key, so an unlisted name still gets a sheet, only without totals. progress may be
        /// null, since every call to it is guarded. When token is cancelled the method returns
        /// without an exception.
        /// </summary>
        public async Task CreateWorksheetAsync(int sheetId, string worksheetName, string query, Action<string> progress, CancellationToken token)
        {
            if (progress != null)
            {
                progress("Opening Workbook Document...Done\n");
            }
            // The context reads through the class's connectionString, and each query below filters
            // on the class's jobId, so only one job's inventory is counted.
            SharePointContext sharePointContext = new SharePointContext(connectionString);
            // FirstOrDefault returns null when no farm row has this jobId. The Feature
            // Definitions, Servers, Services and Farm Solutions cases read from farm, so those
            // sheets need that row.
            Farm farm = sharePointContext.Farms.Where<Farm>((Farm m) => m.JobId == jobId).FirstOrDefault<Farm>();
            List<WebApplication> webApplications = sharePointContext.WebApplications.Where<WebApplication>((WebApplication m) => m.JobId == jobId).ToList<WebApplication>();
            // Child counts are summed across all web applications of the job; for example, two web
            // applications with 3 and 2 content databases give contentDatabaseCount 5.
            int contentDatabaseCount = 0;
            int webApplicationFeatureCount = 0;
            foreach (WebApplication webApplication in webApplications)
            {
                contentDatabaseCount += webApplication.ContentDBs.Count;
                webApplicationFeatureCount += webApplication.Features.Count;
            }
            List<SiteCollection> siteCollections = sharePointContext.SiteCollections.Where<SiteCollection>((SiteCollection m) => m.JobId == jobId).ToList<SiteCollection>();
            int customListTemplateCount = 0;
            int customWebTemplateCount = 0;
            int siteSolutionCount = 0;
            foreach (SiteCollection siteCollection in siteCollections)
            {
                customListTemplateCount += siteCollection.CustomListTemplates.Count;
                customWebTemplateCount += siteCollection.CustomWebTemplates.Count;
                siteSolutionCount += siteCollection.SiteSolutions.Count;
            }
            // These per-web sums feed the Sites, Site Features, Site Columns, Groups and Site
            // Content Types cases.
            List<Web> webs = sharePointContext.Webs.Where<Web>((Web m) => m.JobId == jobId).ToList<Web>();
            int webFeatureCount = 0;
            int webFieldCount = 0;
            int webGroupCount = 0;
            int webContentTypeCount = 0;
            int webListCount = 0;
            foreach (Web web in webs)
            {
                webFeatureCount += web.WebFeatures.Count;
                webFieldCount += web.WebFields.Count;
                webGroupCount += web.WebGroups.Count;
                webContentTypeCount += web.WebContentTypes.Count;
                webListCount += web.Lists.Count<char>();
            }
            // List-level sums feed the List Content Types, List Columns, List Event Recievers and
            // List Forms cases, while List and Libraries uses lists.Count itself.
            List<Pelvera.SPInsight.Core.Models.DataModels.List> lists = sharePointContext.Lists.Where<Pelvera.SPInsight.Core.Models.DataModels.List>((Pelvera.SPInsight.Core.Models.DataModels.List m) => m.JobId == jobId).ToList<Pelvera.SPInsight.Core.Models.DataModels.List>();
            int listContentTypeCount = 0;
            int listColumnCount = 0;
            int listEventReceiverCount = 0;
            int listViewCount = 0;
            int listWorkflowAssociationCount = 0;
            int listUserCustomActionCount = 0;
            int listFormCount = 0;
            foreach (Pelvera.SPInsight.Core.Models.DataModels.List spList in lists)
            {
                listContentTypeCount += spList.ListContentTypes.Count<ListContentType>();
                listColumnCount += spList.ListFields.Count<ListColumn>();
                listEventReceiverCount += spList.ListEventReceivers.Count<EventReceiver>();
                listViewCount += spList.ListViews.Count<ListView>();
                listWorkflowAssociationCount += spList.ListWorkflowAssociations.Count<WorkflowAssociation>();
                listUserCustomActionCount += spList.ListUserCustomActions.Count<UserCustomAction>();
                listFormCount += spList.ListForms.Count<ListForm>();
            }
            // The file at excelFileName is opened for editing and must already hold a workbook
            // with a Sheets element, where the new sheet is registered. The using disposes the
            // package on every exit, including the early returns.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    // A cancellation here leaves the workbook without this sheet, because nothing
                    // has been added yet.
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }
                    if (progress != null)
                    {
                        progress("Creating" + worksheetName + " Document...Done\n");
                    }
                    // The new part starts with an empty SheetData, and every row below is appended
                    // to it.
                    WorksheetPart worksheetPart = spreadsheetDocument.WorkbookPart.AddNewPart<WorksheetPart>();
                    worksheetPart.Worksheet = new Worksheet(new OpenXmlElement[]
                    {
                        new SheetData()
                    });
                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.Sheets;
                    Sheet newSheet = new Sheet();
                    // GetIdOfPart gives the relationship id that ties this Sheet entry to the new
                    // worksheet part; without it the tab would have no content. SpreadsheetML
                    // requires each sheet's SheetId to be unique, so the caller must pass an
                    // unused sheetId.
                    newSheet.Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart);
                    newSheet.SheetId = (uint)sheetId;
                    newSheet.Name = worksheetName;
                    Sheet sheet = newSheet;
                    sheets.Append(new OpenXmlElement[]
                    {
                        sheet
                    });
                    // Fixed widths for five columns are set through the class's SetColumnWidth
                    // before any row exists.
                    SetColumnWidth(worksheetPart.Worksheet, 1u, 32.0);
                    SetColumnWidth(worksheetPart.Worksheet, 2u, 44.0);
                    SetColumnWidth(worksheetPart.Worksheet, 3u, 25.0);
                    SetColumnWidth(worksheetPart.Worksheet, 4u, 25.0);
                    SetColumnWidth(worksheetPart.Worksheet, 7u, 25.0);
                    // Rows are appended here in rising RowIndex order, which SpreadsheetML expects
                    // within SheetData.
                    SheetData sheetData = worksheetPart.Worksheet.GetFirstChild<SheetData>();
                    // text is a scratch string, reused for every cell value written below.
                    string text = "";
                    if (progress != null)
                    {
                        progress("Retriving Data from sqlserver\n");
                    }
                    // SqlReader runs the query, and the using disposes the reader even when an
                    // early return or an exception leaves the block.
                    using (SqlDataReader sqlDataReader = await SqlReader(query))
                    {
                        // num is the row number where the query's header row goes. The switch
                        // below sets it for each known sheet name. If the name is not matched, the
                        // default case sets it for a sheet with no summary labels.
                        int num = 12;
                        // num2 is the row index of the next row to write. It is reset to 4 before
                        // the totals are written.
                        int num2 = num;
                        // fieldCount fixes the number of columns used for the header, the data
                        // rows and the filter range.
                        int fieldCount = sqlDataReader.FieldCount;
                        // num3 receives each parsed number and is the value written into numeric
                        // cells.
                        double num3 = 0.0;
                        long num4 = 0L;
                        // array maps each field ordinal to the name from GetExcelColumnName. That
                        // name is the column part of every cell reference and of the filter range.
                        string[] array = new string[fieldCount];
                        // list holds the total labels and list2 the matching totals at the same
                        // positions. dictionary pairs them by index before they are written.
                        Dictionary<string, int> dictionary = new Dictionary<string, int>();
                        List<string> list = new List<string>();
                        List<int> list2 = new List<int>();
                        for (int i = 0; i < fieldCount; i++)
                        {
                            array[i] = GetExcelColumnName(i);
                        }
                        // Each case adds its labels and totals in matching order and sets num to 4
                        // plus the label count plus 2. For example, Services writes three totals
                        // on rows 4 to 6, Details on 7, leaves 8 blank and puts the header on 9.
                        switch (worksheetName)
                        {
                            case "Feature Definitions":
                                list.Add("Total Feature Definitions");
                                list.Add("Total Hidden Feature Definitions");
                                list.Add("Total Farm Scope Feature Definitions");
                                list.Add("Total Web Application Scoped Feature Definitions");
                                list.Add("Total Site Scoped Feature Definitions");
                                list.Add("Total Web Scoped Feature Defintions");
                                list2.Add(farm.FeatureDefinitions.Count);
                                // Hidden is nullable, so only a stored true is counted and a null
                                // counts as not hidden.
                                list2.Add(farm.FeatureDefinitions.Where(delegate(FeatureDefinition M)
                                {
                                    bool? hidden = M.Hidden;
                                    return hidden.HasValue && hidden.GetValueOrDefault();
                                }).Count<FeatureDefinition>());
                                // CompareTo is case-sensitive, so only a scope of exactly "Farm"
                                // matches. A null scope compares as unequal, so it is never
                                // counted.
                                list2.Add(farm.FeatureDefinitions.Where(delegate(FeatureDefinition M)
                                {
                                    string scope = M.Scope;
                                    return "Farm".CompareTo(scope) == 0;
                                }).Count<FeatureDefinition>());
                                list2.Add(farm.FeatureDefinitions.Where(delegate(FeatureDefinition M)
                                {
                                    string scope = M.Scope;
                                    return "WebApplication".CompareTo(scope) == 0;
                                }).Count<FeatureDefinition>());
                                list2.Add(farm.FeatureDefinitions.Where(delegate(FeatureDefinition M)
                                {
                                    string scope = M.Scope;
                                    return "Site".CompareTo(scope) == 0;
                                }).Count<FeatureDefinition>());
                                list2.Add(farm.FeatureDefinitions.Where(delegate(FeatureDefinition M)
                                {
                                    string scope = M.Scope;
                                    return "Web".CompareTo(scope) == 0;
                                }).Count<FeatureDefinition>());
                                num = 12;
                                break;
                            case "Servers":
                                list.Add("Total Servers in Farm");
                                list2.Add(farm.Servers.Count);
                                num = 7;
                                break;
                            case "Services":
                                list.Add("Total Services in Farm");
                                list.Add("Total Services without Instances");
                                list.Add("Total Required Services ");
                                list2.Add(farm.Services.Count);
                                // Services count as without instances only when Status is exactly
                                // "Unprovisioned".
                                list2.Add(farm.Services.Where(delegate(Pelvera.SPInsight.Core.Models.DataModels.Service M)
                                {
                                    string status = M.Status;
                                    return "Unprovisioned".CompareTo(status) == 0;
                                }).Count<Pelvera.SPInsight.Core.Models.DataModels.Service>());
                                list2.Add(farm.Services.Where(delegate(Pelvera.SPInsight.Core.Models.DataModels.Service M)
                                {
                                    bool? required = M.Required;
                                    return required.HasValue && required.GetValueOrDefault();
                                }).Count<Pelvera.SPInsight.Core.Models.DataModels.Service>());
                                num = 9;
                                break;
                            case "Farm Solutions":
                                list.Add("Total Solutions in Farm");
                                list.Add("Total Deployed Solutions");
                                list.Add("Total UnDeployed Solutions");
                                list2.Add(farm.FarmSolutions.Count);
                                list2.Add(farm.FarmSolutions.Where(delegate(FarmSolution T)
                                {
                                    bool? deployed = T.Deployed;
                                    return deployed.HasValue && deployed.GetValueOrDefault();
                                }).Count<FarmSolution>());
                                // Only a stored false counts as undeployed, and a null Deployed
                                // falls in neither total. For example, 5 solutions with 3 true, 1
                                // false and 1 null give 5, 3 and 1.
                                list2.Add(farm.FarmSolutions.Where(delegate(FarmSolution T)
                                {
                                    bool? deployed = T.Deployed;
                                    return deployed.HasValue && !deployed.GetValueOrDefault();
                                }).Count<FarmSolution>());
                                num = 9;
                                break;
                            case "Web Applications":
                                list.Add("Total Web Applications in Farm");
                                list2.Add(webApplications.Count);
                                num = 7;
                                break;
                            case "Web Application Features":
                                list.Add("Total Web Applications Features");
                                list2.Add(webApplicationFeatureCount);
                                num = 7;
                                break;
                            case "Content Databases":
                                list.Add("Total Content Databases");
                                list2.Add(contentDatabaseCount);
                                num = 7;
                                break;
                            case "Site Collections":
                                list.Add("Total Site Collections");
                                list2.Add(siteCollections.Count);
                                num = 7;
                                break;
                            case "Sites":
                                list.Add("Total Sites");
                                list2.Add(webs.Count);
                                num = 7;
                                break;
                            case "Site Features":
                                list.Add("Total Site Features");
                                list2.Add(webFeatureCount);
                                num = 7;
                                break;
                            case "Site Columns":
                                list.Add("Total Site Columns");
                                list2.Add(webFieldCount);
                                num = 7;
                                break;
                            case "Groups":
                                list.Add("Total Groups");
                                list2.Add(webGroupCount);
                                num = 7;
                                break;
                            case "Site Content Types":
                                list.Add("Total Site Content Types");
                                list2.Add(webContentTypeCount);
                                num = 7;
                                break;
                            case "List and Libraries":
                                list.Add("Total List and Libraries");
                                list2.Add(lists.Count);
                                num = 7;
                                break;
                            case "List Content Types":
                                list.Add("Total List Content Types");
                                list2.Add(listContentTypeCount);
                                num = 7;
                                break;
                            case "List Columns":
                                list.Add("Total List Columns");
                                list2.Add(listColumnCount);
                                num = 7;
                                break;
                            case "List Event Recievers":
                                list.Add("Total List Event Recievers");
                                list2.Add(listEventReceiverCount);
                                num = 7;
                                break;
                            case "List Forms":
                                list.Add("Total List Forms");
                                list2.Add(listFormCount);
                                num = 7;
                                break;
                            default:
                                // list is empty on this path, so num is 6: Details goes on row 4,
                                // row 5 stays blank and the header goes on row 6.
                                num = 4 + list.Count + 2;
                                break;
                        }
                        Worksheet worksheet = worksheetPart.Worksheet;
                        // The filter starts at the header row num and runs from the first to the
                        // last query column. Its end row is set once the rows are written.
                        AutoFilter item = new AutoFilter
                        {
                            Reference = array.First<string>().ToString() + num + ":" + array.Last<string>().ToString() + "20"
                        };
                        // The filter is appended before the Hyperlinks element, which keeps these
                        // two in the order SpreadsheetML expects inside a worksheet.
                        worksheet.Append(new OpenXmlElement[]
                        {
                            item
                        });
                        // Row 1 carries the sheet title in A1 and the back link in B1.
                        Row backLinkRow = new Row
                        {
                            RowIndex = 1u
                        };
                        text = "(Go back to Summary)";
                        Cell cell = new Cell();
                        cell.CellValue = new CellValue(text);
                        cell.CellReference = "B1";
                        cell.DataType = CellValues.String;
                        // The style indexes used in this method point into the workbook's cell
                        // formats, which must already contain entries 1, 2, 3 and 5.
                        cell.StyleIndex = 3u;
                        Cell openXmlElement = cell;
                        backLinkRow.AppendChild<Cell>(openXmlElement);
                        sheetData.AppendChild<Row>(backLinkRow);
                        // The link is internal: Location names a sheet and a cell, so no
                        // relationship part is needed. Clicking B1 jumps to A1 of the sheet named
                        // Summary.
                        Hyperlinks hyperlinks = new Hyperlinks();
                        Hyperlink item2 = new Hyperlink
                        {
                            Reference = "B1",
                            Location = "Summary!A1"
                        };
                        hyperlinks.Append(new OpenXmlElement[]
                        {
                            item2
                        });
                        worksheet.Append(new OpenXmlElement[]
                        {
                            hyperlinks
                        });
                        text = worksheetName;
                        Cell cell2 = new Cell();
                        cell2.CellValue = new CellValue(text);
                        cell2.CellReference = "A1";
                        cell2.DataType = CellValues.String;
                        cell2.StyleIndex = 5u;
                        Cell titleCell = cell2;
                        // The title goes before the back link in the same row 1.
                        backLinkRow.PrependChild<Cell>(titleCell);
                        // Dictionary.Add throws on a repeated label. Each case adds distinct
                        // labels, and list and list2 always have the same length.
                        for (int j = 0; j < list.Count; j++)
                        {
                            dictionary.Add(list[j], list2[j]);
                        }
                        num2 = 4;
                        foreach (KeyValuePair<string, int> keyValuePair in dictionary)
                        {
                            Row summaryRow = new Row
                            {
                                RowIndex = (uint)num2
                            };
                            text = keyValuePair.Key.ToString();
                            // The total is written as text inside the CellValue, and the Number
                            // data type makes Excel read it as a number.
                            string valueText = keyValuePair.Value.ToString();
                            Cell labelCell = new Cell();
                            labelCell.CellValue = new CellValue(text);
                            // A char plus a string concatenates, so 'B' with row 4 gives the
                            // reference "B4".
                            labelCell.CellReference = 'B' + num2.ToString();
                            labelCell.DataType = CellValues.String;
                            Cell summaryLabelCell = labelCell;
                            Cell valueCell = new Cell();
                            valueCell.CellValue = new CellValue(valueText);
                            valueCell.CellReference = 'C' + num2.ToString();
                            valueCell.DataType = CellValues.Number;
                            Cell summaryValueCell = valueCell;
                            summaryRow.AppendChild<Cell>(summaryLabelCell);
                            summaryRow.AppendChild<Cell>(summaryValueCell);
                            sheetData.AppendChild<Row>(summaryRow);
                            num2++;
                        }
                        // Details goes on the first row after the totals, for example row 5 when
                        // there is one total.
                        Row detailsRow = new Row
                        {
                            RowIndex = (uint)num2
                        };
                        text = "Details";
                        Cell cell3 = new Cell();
                        cell3.CellValue = new CellValue(text);
                        cell3.CellReference = "A" + num2;
                        cell3.DataType = CellValues.String;
                        cell3.StyleIndex = 5u;
                        Cell detailsCell = cell3;
                        detailsRow.AppendChild<Cell>(detailsCell);
                        sheetData.AppendChild<Row>(detailsRow);
                        // The two increments leave one blank row after Details, which brings num2
                        // to exactly num.
                        num2++;
                        num2++;
                        // The loop writes nothing when the query returns no records, so an empty
                        // result leaves no header row at all.
                        while (await sqlDataReader.ReadAsync())
                        {
                            // A cancellation mid-read returns without the explicit save below. The
                            // rows added so far stay only in the open package.
                            if (token.IsCancellationRequested)
                            {
                                return;
                            }
                            // For every case, num2 equals num on the first record, so the header
                            // is written exactly once. After that, num2 is always greater than
                            // num.
                            if (num2 == num)
                            {
                                Row headerRow = new Row
                                {
                                    RowIndex = (uint)num2
                                };
                                // Column names come from the reader's field names in ordinal
                                // order, so the header cells line up with the data cells that use
                                // the same array entry.
                                for (int num5 = 0; num5 < fieldCount; num5++)
                                {
                                    text = sqlDataReader.GetName(num5).ToString();
                                    // A field with an empty name gets no header cell, which leaves
                                    // a gap in the header row above that column.
                                    if (text != null && text != "")
                                    {
                                        // DecodeName turns _xHHHH_ escape sequences back into
                                        // characters. Names without such sequences pass through
                                        // unchanged.
                                        text = XmlConvert.DecodeName(text);
                                        Cell headerCell = new Cell();
                                        headerCell.CellValue = new CellValue(text);
                                        headerCell.CellReference = array[num5] + num2;
                                        headerCell.DataType = CellValues.String;
                                        headerCell.StyleIndex = 1u;
                                        Cell openXmlElement3 = headerCell;
                                        headerRow.AppendChild<Cell>(openXmlElement3);
                                    }
                                }
                                sheetData.AppendChild<Row>(headerRow);
                                num2++;
                            }
                            // The header does not use up a record: right after the header, num2 is
                            // already past num, so the first record also becomes a data row.
                            if (num2 > num)
                            {
                                Row dataRow = new Row
                                {
                                    RowIndex = (uint)num2
                                };
                                for (int num6 = 0; num6 < fieldCount; num6++)
                                {
                                    // A database null turns into an empty string here. An empty
                                    // string parses as neither number, so it ends up as an empty
                                    // text cell.
                                    text = sqlDataReader.GetValue(num6).ToString();
                                    text = XmlConvert.DecodeName(text);
                                    // num3 is reset for each cell so that no value carries over
                                    // from the previous column.
                                    num3 = 0.0;
                                    // Row parity sets the banding: even rows get no style and odd
                                    // rows get StyleIndex 2. With the header on row 7, data starts
                                    // on the even row 8.
                                    if (num2 % 2 == 0)
                                    {
                                        // A value that parses as a double is written as a number
                                        // in invariant format, so the decimal point is a period
                                        // whatever the current culture. For example, 1234.5 is
                                        // stored as "1234.5".
                                        if (!double.TryParse(text, out num3) && !long.TryParse(text, out num4))
                                        {
                                            Cell textCell = new Cell();
                                            textCell.CellValue = new CellValue(text);
                                            textCell.CellReference = array[num6] + num2;
                                            textCell.DataType = CellValues.String;
                                            Cell evenTextCell = textCell;
                                            dataRow.AppendChild<Cell>(evenTextCell);
                                        }
                                        else
                                        {
                                            // Numeric cells take their text from the parsed value,
                                            // not the source string, so a value such as "007" is
                                            // written as 7.
                                            text = num3.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                            Cell numberCell = new Cell();
                                            numberCell.CellValue = new CellValue(text);
                                            numberCell.CellReference = array[num6] + num2;
                                            numberCell.DataType = CellValues.Number;
                                            Cell evenNumberCell = numberCell;
                                            dataRow.AppendChild<Cell>(evenNumberCell);
                                        }
                                    }
                                    else if (double.TryParse(text, out num3) || long.TryParse(text, out num4))
                                    {
                                        text = num3.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        Cell numberCell = new Cell();
                                        numberCell.CellValue = new CellValue(text);
                                        numberCell.CellReference = array[num6] + num2;
                                        numberCell.DataType = CellValues.Number;
                                        // Odd rows get the same numeric and text handling as even
                                        // rows, but with StyleIndex 2 added for the banding.
                                        numberCell.StyleIndex = 2u;
                                        Cell oddNumberCell = numberCell;
                                        dataRow.AppendChild<Cell>(oddNumberCell);
                                    }
                                    else
                                    {
                                        Cell textCell = new Cell();
                                        textCell.CellValue = new CellValue(text);
                                        textCell.CellReference = array[num6] + num2;
                                        textCell.DataType = CellValues.String;
                                        textCell.StyleIndex = 2u;
                                        Cell oddTextCell = textCell;
                                        dataRow.AppendChild<Cell>(oddTextCell);
                                    }
                                }
                                sheetData.AppendChild<Row>(dataRow);
                                num2++;
                            }
                            // Progress is reported once per record, so a large result produces one
                            // message per row.
                            if (progress != null)
                            {
                                progress("Adding  Data from sqlserver to sheet...Done\n");
                            }
                        }
                        // The filter is widened to the last row written, num2 - 1. Math.Max keeps
                        // at least the header row: with the header on 7 and ten data rows, num2 is
                        // 18 and the range ends at 17. With no records, num2 stays 7 and the range
                        // ends at 7.
                        item.Reference = array.First<string>().ToString() + num + ":" + array.Last<string>().ToString() + Math.Max(num, num2 - 1);
                        if (progress != null)
                        {
                            progress(worksheetName + "Document Saved...Done\n");
                        }
                        // The reader is closed before the save, so the result set is no longer in
                        // use when the package is written.
                        sqlDataReader.Close();
                        // Saving the workbook and closing the package writes the new sheet into
                        // the file. This only happens when the loop finished without a
                        // cancellation.
                        spreadsheetDocument.WorkbookPart.Workbook.Save();
                        spreadsheetDocument.Close();
                    }
                }
                catch (Exception)
                {
                    // The exception is rethrown unchanged with its original stack trace, and the
                    // using statements still dispose the reader and the document.
                    throw;
                }
            }
        }
    }
}
