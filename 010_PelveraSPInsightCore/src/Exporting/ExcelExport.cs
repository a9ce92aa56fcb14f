/*
 * Streams rows from a SqlDataReader into an .xlsx file built with the Open XML SDK.
 * StartReportProcessing creates the workbook on disk with extra empty sheets, reopens it and
 * leaves an OpenXmlWriter open inside the first sheet's SheetData. AppendDatareaderforSQL then
 * writes a product line, the report headers, a field-name row and one row per record through that
 * writer, and EndReportProcessing closes the open elements, the writer and the document. The
 * writer, the open document, the sheet list, the current sheet index and the per-sheet row count
 * are shared instance state, so these calls must come in that order on one instance. When a
 * sheet's row count reaches maxRowsPerSheet, output moves to the next worksheet part and another
 * sheet is appended to the file; in dual-grid mode a second append reopens the file, installs
 * CreateStylesheet's styles and writes a second grid into the last worksheet part.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.IO;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Xml;
    using System.Xml.Linq;

    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;

    using Pelvera.Windows.Application.Logging;
    using System.Data.OleDb;
    /// <summary>
    /// StartIndex and EvalCounter are never reset, and the written-flags are cleared only on the
    /// dual-grid path, so one instance serves one report file.
    /// </summary>
    public class ExcelExport
    {
        /// <summary>
        /// Passed as the module argument of every ErrorLog entry written by this class.
        /// </summary>
        public const string MODULE_NAME = "ExcelExport";
        private bool isRecordSetAdded = false;
        private System.IO.StreamWriter itemWriter;
        private bool isReportInitialized = false;
        private bool dataAvailable = false;
        /// <summary>
        /// Named color for fill 2 in CreateStylesheet. It is read only when that method runs, which
        /// here is the dual-grid second append, so it must be set before then. Null selects one
        /// fixed color and an unrecognized name selects the switch's default, which differs from
        /// it.
        /// </summary>
        public string headerColor = null;
        /// <summary>
        /// Named color for fill 3 in CreateStylesheet, read under the same rules as headerColor.
        /// </summary>
        public string rowColor = null;
        /// <summary>
        /// Key/value pairs written one per row as "Key: Value" above the field-name row; in
        /// dual-grid mode the "Number of Records" entry is split per grid.
        /// </summary>
        private Dictionary<string, string> reportHeaders = new Dictionary<string, string>();

        public ExcelExport()
        {
        }

        /// <summary>
        /// Stored from the optional errorMessage argument of each append; the error row written
        /// later uses the argument itself, not this property.
        /// </summary>
        private string ErrorMessageInCaseOfNoEntry { get; set; }

        /// <summary>
        /// Set once the report-header rows and their trailing blank row are written; dual-grid mode
        /// clears it so the second grid gets its own headers.
        /// </summary>
        private bool IsHeaderWritten { get; set; }

        /// <summary>
        /// Set once the product line and blank row are written; dual-grid mode clears it so the
        /// second grid repeats them.
        /// </summary>
        private bool IsProductInfoWritten { get; set; }

        public string XLSVersion { get; set; }

        public string Productname { get; set; }

        public string productVersion { get; set; }


        public string Reportname { get; set; }

        public bool IsEval { get; set; }

        /// <summary>
        /// Records written in evaluation mode, summed over every append call on this instance and
        /// compared with EVAL_RECORD_COUNT after each row.
        /// </summary>
        private long EvalCounter { get; set; }

        /// <summary>
        /// Set to true when the evaluation cap stops the read loop.
        /// </summary>
        private bool EvalLimiter { get; set; }

        /// <summary>
        /// When true, two append calls write two grids: the first call closes its writer and the
        /// document at its end, and the second reopens the file and writes into the last worksheet
        /// part.
        /// </summary>
        public bool DualGridOption { get; set; }

        /// <summary>
        /// Number of dual-grid field-name rows written so far. It selects which part of a "Number
        /// of Records" value is shown and decides whether an append reopens the document (count
        /// &gt; 0) or closes it (count == 1).
        /// </summary>
        public int count { get; set; }

        /// <summary>
        /// Evaluation cap on written records. Because the check follows each completed row, a value
        /// of 0 still lets one record through.
        /// </summary>
        public long EVAL_RECORD_COUNT { get; set; }

        public string ReportFormat { get; set; }

        /// <summary>
        /// Dictionary.Add throws ArgumentException for a key already present, so each header name
        /// can be added only once; headers are written in the dictionary's enumeration order.
        /// </summary>
        public void AddReportHeader(string HeaderName, string HeaderValue)
        {
            this.ReportHeaders.Add(HeaderName, HeaderValue);
        }

        public bool DataAvailable
        {
            get
            {
                return this.dataAvailable;
            }

            set
            {
                this.dataAvailable = value;
            }
        }

        /// <summary>
        /// Path of the workbook on disk. The sheet-insertion helpers and the dual-grid path reopen
        /// the file by this path, so it must not change between start and end.
        /// </summary>
        public string InputFileName
        {
            get
            {
                return inputFileName;
            }

            set
            {
                inputFileName = value;
            }
        }

        public bool IsRecordSetAdded
        {
            get
            {
                return this.isRecordSetAdded;
            }

            set
            {
                this.isRecordSetAdded = value;
            }
        }

        public bool IsReportInitialized
        {
            get
            {
                return this.isReportInitialized;
            }

            set
            {
                this.isReportInitialized = value;
            }
        }

        public StreamWriter ItemWriter
        {
            get
            {
                return this.itemWriter;
            }

            set
            {
                this.itemWriter = value;
            }
        }

        public Dictionary<string, string> ReportHeaders
        {
            get
            {
                return this.reportHeaders;
            }

            set
            {
                this.reportHeaders = value;
            }
        }

        /// <summary>
        /// Forward-only writer on the current worksheet part. Between calls it sits inside an open
        /// Worksheet and SheetData, which EndReportProcessing, the dual-grid close or a sheet
        /// switch must end.
        /// </summary>
        private OpenXmlWriter ExcelReportwriter { get; set; }
        /// <summary>
        /// Worksheet parts of the open document in the order WorksheetParts yields them; StartIndex
        /// indexes into this list.
        /// </summary>
        private List<WorksheetPart> Items { get; set; }

        /// <summary>
        /// Worksheet part the writer currently targets.
        /// </summary>
        private WorksheetPart worksheetPartItem { get; set; }

        /// <summary>
        /// Document kept open for editing while rows stream in; closing it saves the parts written
        /// through the writer.
        /// </summary>
        private SpreadsheetDocument myDoc { get; set; }

        private WorkbookPart workbookPart { get; set; }

        /// <summary>
        /// Position in Items of the sheet being filled. It starts at 0 and only grows, by one per
        /// sheet switch.
        /// </summary>
        private long StartIndex { get; set; }

        /// <summary>
        /// Counts every row on the current sheet toward maxRowsPerSheet, including product, header
        /// and title rows.
        /// </summary>
        private long AddedRowIndex { get; set; }

        /// <summary>
        /// Row cap per sheet, equal to the row limit of an .xlsx worksheet; reaching it moves
        /// output to the next part.
        /// </summary>
        private long maxRowsPerSheet = 1048576;

        private List<WorksheetPart> RemoveItems { get; set; }

        private string inputFileName = string.Empty;

        /// <summary>
        /// Must run before any append. Exceptions are logged and not rethrown, so a failed start
        /// shows up only as later failures when the writer is used.
        /// </summary>
        public void StartReportProcessing(string filePath)
        {
            try
            {
                this.InputFileName = filePath;
                this.CreateSpreadsheetWorkbook(this.InputFileName);
                // Adds one worksheet beyond the one created above in normal mode and two in
                // evaluation mode, giving 2 or 3 worksheet parts named Sheet2 and, in evaluation
                // mode, Sheet3.
                if (!IsEval)
                {
                    for (int i = 1; i <= 1; i++)
                    {
                        InsertWorksheet(this.InputFileName);
                    }
                }
                else
                {
                    for (int i = 1; i <= 2; i++)
                    {
                        InsertWorksheet(this.InputFileName);
                    }
                }
                // Each insertion opened and closed the file on its own, so it is opened once more
                // here and kept open in myDoc for the whole streaming phase.
                this.myDoc = SpreadsheetDocument.Open(this.InputFileName, true);
                workbookPart = myDoc.WorkbookPart;
                Items = workbookPart.WorksheetParts.Select(it => it).ToList();
                if (Items.Count > 0)
                {
                    // On a fresh instance StartIndex is 0, so this is the first part in Items. If
                    // Items is empty, worksheetPartItem stays null, creating the writer throws and
                    // the catch logs it.
                    this.worksheetPartItem = Items[(int)this.StartIndex];
                }


                this.ExcelReportwriter = OpenXmlWriter.Create(worksheetPartItem);

                // Only the opening tags are written here; rows go in between, and the matching end
                // tags come later from EndReportProcessing, the dual-grid close or a sheet switch.
                this.ExcelReportwriter.WriteStartElement(new Worksheet());
                this.ExcelReportwriter.WriteStartElement(new SheetData());

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "StartReportProcessing", ex.Message);
            }
        }

        /// <summary>
        /// Creates the file at filepath with a workbook, one empty worksheet listed as Sheet1 and a
        /// styles part from CreateDefaultStylesheet. The using block disposes the document, which
        /// saves it, so later steps can reopen it by path. Errors are logged and swallowed.
        /// </summary>
        public void CreateSpreadsheetWorkbook(string filepath)
        {
            try
            {
                // Create a spreadsheet document by supplying the filepath.
                // By default, AutoSave = true, Editable = true, and Type = xlsx.
                using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(filepath, SpreadsheetDocumentType.Workbook))
                {
                    // Add a WorkbookPart to the document.
                    WorkbookPart workbookpart = spreadsheetDocument.AddWorkbookPart();
                    workbookpart.Workbook = new Workbook();

                    // Add a WorksheetPart to the WorkbookPart.
                    WorksheetPart worksheetPart = workbookpart.AddNewPart<WorksheetPart>();
                    worksheetPart.Worksheet = new Worksheet(new SheetData());

                    // Add Sheets to the Workbook.
                    Sheets sheets = spreadsheetDocument.WorkbookPart.Workbook.AppendChild<Sheets>(new Sheets());

                    // Append a new worksheet and associate it with the workbook.
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadsheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                        SheetId = 1
                    };
                    // SheetId is 1, so the name is "Sheet1"; the insertion helpers number further
                    // sheets from the highest SheetId.
                    sheet.Name = "Sheet" + sheet.SheetId;
                    sheets.Append(sheet);

                    workbookpart.Workbook.Save();

                    // The styles part is added after the workbook save but before disposal, so it
                    // is still written out when the document is disposed.
                    WorkbookStylesPart workbookStylesPart = workbookpart.AddNewPart<WorkbookStylesPart>();
                    workbookStylesPart.Stylesheet = CreateDefaultStylesheet();
                    workbookStylesPart.Stylesheet.Save();
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "CreateSpreadsheetWorkbook", ex.Message);
            }


        }

        /// <summary>
        /// Builds the stylesheet for every new workbook: four fonts, three fills, two borders and
        /// seven cell formats, each format pointing into those lists by zero-based position. Cells
        /// written by this class set no StyleIndex, so they take format 0 (font 0, fill 0, border
        /// 0).
        /// </summary>
        private Stylesheet CreateDefaultStylesheet()
        {
            return new Stylesheet(
                new Fonts(
                    new Font(
                        new FontSize() { Val = 11D },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "000000" },
                        new FontName() { Val = "Calibri" }),
                    new Font(
                        new Bold(),
                        new FontSize() { Val = 11D },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "FF0000" },
                        new FontName() { Val = "Calibri" }),
                    new Font(
                        new Italic(),
                        new FontSize() { Val = 11D },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "000000" },
                        new FontName() { Val = "Calibri" }),
                    new Font(
                        new FontSize() { Val = 16D },
                        new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "000000" },
                        new FontName() { Val = "Times New Roman" })),
                new Fills(
                    new Fill(new PatternFill() { PatternType = PatternValues.None }),
                    new Fill(new PatternFill() { PatternType = PatternValues.Gray125 }),
                    new Fill(new PatternFill(new ForegroundColor() { Rgb = "FFFFFF00" }) { PatternType = PatternValues.Solid })),
                new Borders(
                    new Border(
                        new LeftBorder(),
                        new RightBorder(),
                        new TopBorder(),
                        new BottomBorder(),
                        new DiagonalBorder()),
                    new Border(
                        new LeftBorder(new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new RightBorder(new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new TopBorder(new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new BottomBorder(new DocumentFormat.OpenXml.Spreadsheet.Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                        new DiagonalBorder())),
                new CellFormats(
                    new CellFormat() { FontId = 0U, FillId = 0U, BorderId = 0U },
                    new CellFormat() { FontId = 1U, FillId = 0U, BorderId = 0U, ApplyFont = true },
                    new CellFormat() { FontId = 2U, FillId = 0U, BorderId = 0U, ApplyFont = true },
                    new CellFormat() { FontId = 3U, FillId = 0U, BorderId = 0U, ApplyFont = true },
                    new CellFormat() { FontId = 0U, FillId = 2U, BorderId = 0U, ApplyFill = true },
                    new CellFormat(new Alignment() { Horizontal = HorizontalAlignmentValues.Center, Vertical = VerticalAlignmentValues.Center }) { FontId = 0U, FillId = 0U, BorderId = 0U, ApplyAlignment = true },
                    new CellFormat() { FontId = 0U, FillId = 0U, BorderId = 1U, ApplyBorder = true }));
        }

        /// <summary>
        /// Builds the stylesheet installed by the dual-grid second append. Fill 2 takes its color
        /// from headerColor and fill 3 from rowColor. Every list is referenced by zero-based
        /// position, so inserting or reordering a font, fill or border shifts every CellFormat that
        /// points past it.
        /// </summary>
        public Stylesheet CreateStylesheet()
        {
            // Declares the mc and x14ac namespaces and marks x14ac ignorable, so readers that do
            // not know that namespace can skip its content.
            Stylesheet stylesheet1 = new Stylesheet() { MCAttributes = new MarkupCompatibilityAttributes() { Ignorable = "x14ac" } };
            stylesheet1.AddNamespaceDeclaration("mc", "http://schemas.openxmlformats.org/markup-compatibility/2006");
            stylesheet1.AddNamespaceDeclaration("x14ac", "http://schemas.microsoft.com/office/spreadsheetml/2009/9/ac");

            Fonts fonts1 = new Fonts() { Count = 1U, KnownFonts = true };

            Font font1 = new Font();
            FontSize fontSize1 = new FontSize() { Val = 11D };
            DocumentFormat.OpenXml.Spreadsheet.Color color1 = new DocumentFormat.OpenXml.Spreadsheet.Color() { Theme = 1U };
            FontName fontName1 = new FontName() { Val = "Calibri" };
            FontFamilyNumbering fontFamilyNumbering1 = new FontFamilyNumbering() { Val = 2 };
            FontScheme fontScheme1 = new FontScheme() { Val = FontSchemeValues.Minor };

            // Fonts are indexed by their append order below: font1 is index 0, font2 index 1, and
            // so on through font9 at index 8.
            Font font2 = new Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color() { Theme = 1U }, new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 });

            Font font3 = new Font(new Bold(), new Underline(), new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "00008B" }, new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 });

            Font font4 = new Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "00FF4500" }, new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 });

            Font font5 = new Font(new Bold(), new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 16 });
            Font font6 = new Font(new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 20 });
            Font font7 = new Font(new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 }, new FontSize() { Val = 15 });
            Font font8 = new Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "808080" }, new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 });
            Font font9 = new Font(new Bold(), new DocumentFormat.OpenXml.Spreadsheet.Color() { Rgb = "FF0000" }, new FontName() { Val = "Calibri" }, new FontFamilyNumbering() { Val = 2 });

            font1.Append(fontSize1);
            font1.Append(color1);
            font1.Append(fontName1);
            font1.Append(fontFamilyNumbering1);
            font1.Append(fontScheme1);
            fonts1.Append(font1);
            fonts1.Append(font2);
            fonts1.Append(font3);
            fonts1.Append(font4);
            fonts1.Append(font5);
            fonts1.Append(font6);
            fonts1.Append(font7);
            fonts1.Append(font8);
            fonts1.Append(font9);

            // Fill 0 and fill 1 hold the none and gray125 patterns that Excel expects at the start
            // of the fill list; custom fills begin at index 2.
            Fills fills1 = new Fills() { Count = 5U };

            // FillId = 0
            Fill fill1 = new Fill();
            PatternFill patternFill1 = new PatternFill() { PatternType = PatternValues.None };
            fill1.Append(patternFill1);

            // FillId = 1
            Fill fill2 = new Fill();
            PatternFill patternFill2 = new PatternFill() { PatternType = PatternValues.Gray125 };
            fill2.Append(patternFill2);

            // FillId = 2
            Fill fill3 = new Fill();
            PatternFill patternFill3 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor1;

            if (headerColor != null)
            {
                // Matching is ordinal and case-sensitive: "SkyBlue" hits its own case, while
                // "skyblue" or any unlisted name falls through to the default branch.
                switch (headerColor)
                {
                    case "WhiteSmoke":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F5F5F5" };
                        break;
                    case "Snow":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFAFA" };
                        break;
                    case "MistyRose":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4E1" };
                        break;
                    case "Seashell":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFF5EE" };
                        break;
                    case "Linen":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FAF0E6" };
                        break;
                    case "AntiqueWhite":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FAEBD7" };
                        break;
                    case "BlanchedAlmond":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFEBCD" };
                        break;
                    case "PapayaWhip":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFEFD5" };
                        break;
                    case "OldLace":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FDF5E6" };
                        break;
                    case "FloralWhite":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFAF0" };
                        break;
                    case "Cornsilk":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFF8DC" };
                        break;
                    case "LemonChiffon":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFACD" };
                        break;
                    case "Beige":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F5F5DC" };
                        break;
                    case "LightGoldenrodYellow":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FAFAD2" };
                        break;
                    case "LightYellow":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFE0" };
                        break;
                    case "Ivory":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFF0" };
                        break;
                    case "MintCream":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F5FFFA" };
                        break;
                    case "Azure":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F0FFFF" };
                        break;
                    case "LightCyan":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00E0FFFF" };
                        break;
                    case "AliceBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F0F8FF" };
                        break;
                    case "Lavender":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00E6E6FA" };
                        break;
                    case "GhostWhite":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F8F8FF" };
                        break;
                    case "LavenderBlush":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFF0F5" };
                        break;
                    case "Gainsboro":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00DCDCDC" };
                        break;
                    case "LightGrey":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00D3D3D3" };
                        break;
                    case "PeachPuff":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFDAB9" };
                        break;
                    case "Bisque":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4C4" };
                        break;
                    case "NavajoWhite":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFDEAD" };
                        break;
                    case "Moccasin":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFE4B5" };
                        break;
                    case "Wheat":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F5DEB3" };
                        break;
                    case "Pink":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFC0CB" };
                        break;
                    case "LightPink":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFB6C1" };
                        break;
                    case "Silver":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00C0C0C0" };
                        break;
                    case "LightGreen":
                        foregroundColor1 = new ForegroundColor() { Rgb = "0090EE90" };
                        break;
                    case "PaleGreen":
                        foregroundColor1 = new ForegroundColor() { Rgb = "0098FB98" };
                        break;
                    case "Aquamarine":
                        foregroundColor1 = new ForegroundColor() { Rgb = "007FFFD4" };
                        break;
                    case "PowderBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00B0E0E6" };
                        break;
                    case "LightBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00ADD8E6" };
                        break;
                    case "SkyBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "0087CEEB" };
                        break;
                    case "LightSkyBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "0087CEFA" };
                        break;
                    case "LightSteelBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00B0C4DE" };
                        break;
                    case "HotPink":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FF69B4" };
                        break;
                    case "RosyBrown":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00BC8F8F" };
                        break;
                    case "Tomato":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FF6347" };
                        break;
                    case "SandyBrown":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00F4A460" };
                        break;
                    case "CornflowerBlue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "006495ED" };
                        break;
                    case "Red":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FF0000" };
                        break;
                    case "OrangeRed":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FF4500" };
                        break;
                    case "Orange":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFA500" };
                        break;
                    case "GreenYellow":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00ADFF2F" };
                        break;
                    case "Blue":
                        foregroundColor1 = new ForegroundColor() { Rgb = "000000FF" };
                        break;
                    case "Chocolate":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00D2691E" };
                        break;
                    case "LightSeaGreen":
                        foregroundColor1 = new ForegroundColor() { Rgb = "0020B2AA" };
                        break;
                    case "Olive":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00808000" };
                        break;
                    case "Green":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00008000" };
                        break;
                    case "Black":
                        foregroundColor1 = new ForegroundColor() { Rgb = "00000000" };
                        break;
                    default:
                        foregroundColor1 = new ForegroundColor() { Rgb = "00FFFFFF" };
                        break;
                }
            }
            else
            {
                // A null headerColor skips the switch and uses this fixed value, which is not the
                // value of the default branch used for unknown names.
                foregroundColor1 = new ForegroundColor() { Rgb = "00B0E0E6" };
            }

            BackgroundColor backgroundColor1 = new BackgroundColor() { Indexed = 64U };
            patternFill3.Append(foregroundColor1);
            patternFill3.Append(backgroundColor1);
            fill3.Append(patternFill3);

            // FillId = 3
            Fill fill4 = new Fill();
            PatternFill patternFill4 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor2;

            // Same name table as the header switch, applied to rowColor for fill 3, with the same
            // split between null and unknown names.
            if (rowColor != null)
            {
                switch (rowColor)
                {
                    case "WhiteSmoke":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F5F5F5" };
                        break;
                    case "Snow":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFAFA" };
                        break;
                    case "MistyRose":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4E1" };
                        break;
                    case "Seashell":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFF5EE" };
                        break;
                    case "Linen":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FAF0E6" };
                        break;
                    case "AntiqueWhite":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FAEBD7" };
                        break;
                    case "BlanchedAlmond":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFEBCD" };
                        break;
                    case "PapayaWhip":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFEFD5" };
                        break;
                    case "OldLace":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FDF5E6" };
                        break;
                    case "FloralWhite":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFAF0" };
                        break;
                    case "Cornsilk":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFF8DC" };
                        break;
                    case "LemonChiffon":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFACD" };
                        break;
                    case "Beige":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F5F5DC" };
                        break;
                    case "LightGoldenrodYellow":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FAFAD2" };
                        break;
                    case "LightYellow":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFE0" };
                        break;
                    case "Ivory":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFF0" };
                        break;
                    case "MintCream":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F5FFFA" };
                        break;
                    case "Azure":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F0FFFF" };
                        break;
                    case "LightCyan":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00E0FFFF" };
                        break;
                    case "AliceBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F0F8FF" };
                        break;
                    case "Lavender":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00E6E6FA" };
                        break;
                    case "GhostWhite":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F8F8FF" };
                        break;
                    case "LavenderBlush":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFF0F5" };
                        break;
                    case "Gainsboro":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00DCDCDC" };
                        break;
                    case "LightGrey":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00D3D3D3" };
                        break;
                    case "PeachPuff":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFDAB9" };
                        break;
                    case "Bisque":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4C4" };
                        break;
                    case "NavajoWhite":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFDEAD" };
                        break;
                    case "Moccasin":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFE4B5" };
                        break;
                    case "Wheat":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F5DEB3" };
                        break;
                    case "Pink":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFC0CB" };
                        break;
                    case "LightPink":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFB6C1" };
                        break;
                    case "Silver":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00C0C0C0" };
                        break;
                    case "LightGreen":
                        foregroundColor2 = new ForegroundColor() { Rgb = "0090EE90" };
                        break;
                    case "PaleGreen":
                        foregroundColor2 = new ForegroundColor() { Rgb = "0098FB98" };
                        break;
                    case "Aquamarine":
                        foregroundColor2 = new ForegroundColor() { Rgb = "007FFFD4" };
                        break;
                    case "PowderBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00B0E0E6" };
                        break;
                    case "LightBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00ADD8E6" };
                        break;
                    case "SkyBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "0087CEEB" };
                        break;
                    case "LightSkyBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "0087CEFA" };
                        break;
                    case "LightSteelBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00B0C4DE" };
                        break;
                    case "HotPink":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FF69B4" };
                        break;
                    case "RosyBrown":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00BC8F8F" };
                        break;
                    case "Tomato":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FF6347" };
                        break;
                    case "SandyBrown":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00F4A460" };
                        break;
                    case "CornflowerBlue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "006495ED" };
                        break;
                    case "Red":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FF0000" };
                        break;
                    case "OrangeRed":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FF4500" };
                        break;
                    case "Orange":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFA500" };
                        break;
                    case "GreenYellow":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00ADFF2F" };
                        break;
                    case "Blue":
                        foregroundColor2 = new ForegroundColor() { Rgb = "000000FF" };
                        break;
                    case "Chocolate":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00D2691E" };
                        break;
                    case "LightSeaGreen":
                        foregroundColor2 = new ForegroundColor() { Rgb = "0020B2AA" };
                        break;
                    case "Olive":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00808000" };
                        break;
                    case "Green":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00008000" };
                        break;
                    case "Black":
                        foregroundColor2 = new ForegroundColor() { Rgb = "00000000" };
                        break;
                    default:
                        foregroundColor2 = new ForegroundColor() { Rgb = "00FFFFFF" };
                        break;
                }
            }
            else
            {
                foregroundColor2 = new ForegroundColor() { Rgb = "00B0E0E6" };
            }

            // Unlike fill 2, this fill's background is an RGB value rather than an indexed color.
            BackgroundColor backgroundColor2 = new BackgroundColor() { Rgb = "00FFA500" };
            patternFill4.Append(foregroundColor2);
            patternFill4.Append(backgroundColor2);
            fill4.Append(patternFill4);

            // FillId = 4
            Fill fill5 = new Fill();
            PatternFill patternFill5 = new PatternFill() { PatternType = PatternValues.Solid };
            ForegroundColor foregroundColor3 = new ForegroundColor() { Rgb = "FFFFFF00" };
            BackgroundColor backgroundColor3 = new BackgroundColor() { Indexed = 64U };

            patternFill5.Append(foregroundColor3);
            patternFill5.Append(backgroundColor3);

            fill5.Append(patternFill5);

            // Append order fixes each FillId: fill1 is 0 through fill5 at 4, matching the comments
            // above.
            fills1.Append(fill1);
            fills1.Append(fill2);
            fills1.Append(fill3);
            fills1.Append(fill4);
            fills1.Append(fill5);

            // borderd cells
            Borders borders1 = new Borders() { Count = 1U };

            // BorderId = 0
            Border border1 = new Border();
            // Border 0 has thin lines on all four sides, so unstyled cells under this stylesheet
            // are boxed.
            LeftBorder leftBorder1 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder1 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder1 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder1 = new BottomBorder() { Style = BorderStyleValues.Thin };
            DiagonalBorder diagonalBorder1 = new DiagonalBorder();

            border1.Append(leftBorder1);
            border1.Append(rightBorder1);
            border1.Append(topBorder1);
            border1.Append(bottomBorder1);
            border1.Append(diagonalBorder1);

            // BorderId = 1
            Border border2 = new Border();
            LeftBorder leftBorder2 = new LeftBorder() { Style = BorderStyleValues.Thin };
            RightBorder rightBorder2 = new RightBorder() { Style = BorderStyleValues.Thin };
            TopBorder topBorder2 = new TopBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder2 = new BottomBorder() { Style = BorderStyleValues.Thin };

            border2.Append(leftBorder2);
            border2.Append(rightBorder2);
            border2.Append(topBorder2);
            border2.Append(bottomBorder2);

            // BorderId = 2
            Border border3 = new Border();
            LeftBorder leftBorder3 = new LeftBorder() { Style = BorderStyleValues.Thick };
            RightBorder rightBorder3 = new RightBorder() { Style = BorderStyleValues.Thin };

            border3.Append(leftBorder3);
            border3.Append(rightBorder3);

            // BorderId = 3
            Border border4 = new Border();
            RightBorder rightBorder4 = new RightBorder() { Style = BorderStyleValues.Thin };

            border4.Append(rightBorder4);

            // BorderId = 4
            Border border5 = new Border();
            LeftBorder leftBorder5 = new LeftBorder() { Style = BorderStyleValues.Thick };
            RightBorder rightBorder5 = new RightBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder5 = new BottomBorder() { Style = BorderStyleValues.Thin };

            border5.Append(leftBorder5);
            border5.Append(rightBorder5);
            border5.Append(bottomBorder5);

            // BorderId = 5
            Border border6 = new Border();
            RightBorder rightBorder6 = new RightBorder() { Style = BorderStyleValues.Thin };
            BottomBorder bottomBorder6 = new BottomBorder() { Style = BorderStyleValues.Thin };

            border6.Append(rightBorder6);
            border6.Append(bottomBorder6);

            // Append order gives border1 BorderId 0 through border6 BorderId 5; the cell formats
            // below refer to these positions.
            borders1.Append(border1);
            borders1.Append(border2);
            borders1.Append(border3);
            borders1.Append(border4);
            borders1.Append(border5);
            borders1.Append(border6);

            CellStyleFormats cellStyleFormats1 = new CellStyleFormats() { Count = 1U };
            CellFormat cellFormat1 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U };

            cellStyleFormats1.Append(cellFormat1);

            // Cell formats are referenced by position: cellFormat2 is index 0, the default for
            // unstyled cells; cellFormat3 is index 1, with font 1, the headerColor fill 2 and
            // border 1; cellFormat4 is index 2, with the rowColor fill 3; and so on through
            // cellFormat15 at index 13.
            CellFormats cellFormats1 = new CellFormats() { Count = 4U };
            CellFormat cellFormat2 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 0U, BorderId = 0U, FormatId = 0U };

            CellFormat cellFormat3 = new CellFormat() { NumberFormatId = 0U, FontId = 1U, FillId = 2U, BorderId = 1U, FormatId = 0U, ApplyFill = true, ApplyBorder = true };
            CellFormat cellFormat4 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat5 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat6 = new CellFormat() { NumberFormatId = 0U, FontId = 3U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat7 = new CellFormat() { NumberFormatId = 0U, FontId = 4U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat8 = new CellFormat() { NumberFormatId = 0U, FontId = 6U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat9 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, BorderId = 5U, FormatId = 0U, ApplyFill = true };

            CellFormat cellFormat10 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 2U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat11 = new CellFormat() { NumberFormatId = 0U, FontId = 7U, FillId = 0U, BorderId = 0U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat12 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, BorderId = 5U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat13 = new CellFormat() { NumberFormatId = 0U, FontId = 0U, FillId = 3U, BorderId = 4U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat14 = new CellFormat() { NumberFormatId = 0U, FontId = 2U, FillId = 0U, BorderId = 3U, FormatId = 0U, ApplyFill = true };
            CellFormat cellFormat15 = new CellFormat() { NumberFormatId = 0U, FontId = 8U, FillId = 0U, BorderId = 0U, FormatId = 0U, ApplyFont = true };

            cellFormats1.Append(cellFormat2);
            cellFormats1.Append(cellFormat3);
            cellFormats1.Append(cellFormat4);
            cellFormats1.Append(cellFormat5);
            cellFormats1.Append(cellFormat6);
            cellFormats1.Append(cellFormat7);
            cellFormats1.Append(cellFormat8);
            cellFormats1.Append(cellFormat9);
            cellFormats1.Append(cellFormat10);
            cellFormats1.Append(cellFormat11);
            cellFormats1.Append(cellFormat12);
            cellFormats1.Append(cellFormat13);
            cellFormats1.Append(cellFormat14);
            cellFormats1.Append(cellFormat15);

            CellStyles cellStyles1 = new CellStyles() { Count = 1U };
            CellStyle cellStyle1 = new CellStyle() { Name = "Normal", FormatId = 0U, BuiltinId = 0U };

            cellStyles1.Append(cellStyle1);
            DifferentialFormats differentialFormats1 = new DifferentialFormats() { Count = 0U };
            TableStyles tableStyles1 = new TableStyles() { Count = 0U, DefaultTableStyle = "TableStyleMedium2", DefaultPivotStyle = "PivotStyleMedium9" };

            StylesheetExtensionList stylesheetExtensionList1 = new StylesheetExtensionList();

            StylesheetExtension stylesheetExtension1 = new StylesheetExtension() { Uri = "{EB79DEF2-80B8-43e5-95BD-54CBDDF9020C}" };
            stylesheetExtensionList1.Append(stylesheetExtension1);

            // Children are appended in the order the SpreadsheetML schema sets for a stylesheet
            // (fonts, fills, borders, cell style formats, cell formats, cell styles, differential
            // formats, table styles, extensions); any other order breaks the schema.
            stylesheet1.Append(fonts1);
            stylesheet1.Append(fills1);
            stylesheet1.Append(borders1);
            stylesheet1.Append(cellStyleFormats1);
            stylesheet1.Append(cellFormats1);
            stylesheet1.Append(cellStyles1);
            stylesheet1.Append(differentialFormats1);
            stylesheet1.Append(tableStyles1);
            stylesheet1.Append(stylesheetExtensionList1);
            return stylesheet1;
        }

        /// <summary>
        /// Opens the file by path, adds an empty worksheet part plus a Sheet entry pointing at it,
        /// and saves by disposing. It needs the Sheets element that CreateSpreadsheetWorkbook
        /// makes; without one, sheets is null, the call throws and the catch logs it.
        /// </summary>
        public void InsertWorksheet(string docName)
        {
            try
            {
                // Open the document for editing.
                using (SpreadsheetDocument document = SpreadsheetDocument.Open(docName, true))
                {
                    WorkbookPart workbookPart = document.WorkbookPart;
                    WorksheetPart newWorksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    newWorksheetPart.Worksheet = new Worksheet(new SheetData());
                    newWorksheetPart.Worksheet.Save();

                    Sheets sheets = document.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                    string relationshipId = workbookPart.GetIdOfPart(newWorksheetPart);

                    // New IDs continue from the highest existing SheetId: with Sheet1 and Sheet2
                    // present, the new sheet gets ID 3 and the name "Sheet3". An empty Sheets list
                    // starts at 1.
                    uint sheetId = 1;
                    if (sheets.Elements<Sheet>().Count() > 0)
                    {
                        sheetId =
                            sheets.Elements<Sheet>().Select(s => s.SheetId.Value).Max() + 1;
                    }

                    string sheetName = "Sheet" + sheetId;

                    Sheet sheet = new Sheet() { Id = relationshipId, SheetId = sheetId, Name = sheetName };
                    sheets.Append(sheet);
                    document.WorkbookPart.Workbook.Save();
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "InsertWorksheet", ex.Message);
            }
        }


        /// <summary>
        /// Writes one grid. On first use it writes the product line and a blank row, then the
        /// report headers and a blank row, then the field-name row and an optional errorMessage
        /// row, then one row per record read. headers names the reader columns to export and sets
        /// their order. Any exception is logged and ends the call, leaving the writer where it
        /// stopped.
        /// </summary>
        public void AppendDatareaderforSQL(SqlDataReader dataReader, List<string> headers, [Optional] string errorMessage)
        {
            string CellValue = "";
            try
            {
                this.ErrorMessageInCaseOfNoEntry = errorMessage;
                // Runs only for the second and later grids in dual-grid mode; the first grid's
                // call closed the writer and the document at its end, so the file is reopened
                // here.
                if (DualGridOption == true && count > 0)
                {
                    this.myDoc = SpreadsheetDocument.Open(this.InputFileName, true);
                    workbookPart = myDoc.WorkbookPart;
                    Items = workbookPart.WorksheetParts.Select(it => it).ToList();
                    // Reuses the existing styles part when there is one and replaces its
                    // stylesheet with CreateStylesheet, so headerColor and rowColor take effect
                    // from this point.
                    WorkbookStylesPart workbookStylesPart = myDoc.WorkbookPart.WorkbookStylesPart ?? myDoc.WorkbookPart.AddNewPart<WorkbookStylesPart>();

                    workbookStylesPart.Stylesheet = CreateStylesheet();
                    workbookStylesPart.Stylesheet.Save();
                    if (Items.Count > 0)
                    {
                        // The second grid goes into the last worksheet part in Items, not the part
                        // at StartIndex.
                        this.worksheetPartItem = Items.LastOrDefault();
                    }

                    ExcelReportwriter = OpenXmlWriter.Create(worksheetPartItem);

                    ExcelReportwriter.WriteStartElement(new Worksheet());
                    ExcelReportwriter.WriteStartElement(new SheetData());
                }

                // The product block is written once per grid and counts as two rows.
                if (!IsProductInfoWritten)
                {
                    IsProductInfoWritten = true;

                    Row row1 = new Row();
                    ExcelReportwriter.WriteStartElement(row1);

                    Cell ProductCell = new Cell();
                    ProductCell.DataType = CellValues.String;
                    CellValue productNameCell = new CellValue();
                    // Example: Productname "Report" with productVersion "3.0" gives "Report v3.0 ,
                    // " followed by the current local time as text.
                    productNameCell.Text = this.Productname + " v" + this.productVersion + " , " + System.DateTime.Now;
                    ProductCell.Append(productNameCell);
                    ExcelReportwriter.WriteElement(ProductCell);
                    ExcelReportwriter.WriteEndElement();

                    // To leave a blank row in each Excel sheet between the Header details and the Item information 
                    Row blankRow = new Row();
                    ExcelReportwriter.WriteStartElement(blankRow);
                    ExcelReportwriter.WriteEndElement();

                    row1 = null;
                    ProductCell = null;
                    productNameCell = null;
                    blankRow = null;
                    AddedRowIndex += 2;
                }
                if (!IsHeaderWritten)
                {
                    IsHeaderWritten = true;

                    string reportHeaderValue = string.Empty;
                    Row row1 = new Row();

                    // Each header takes its own row, with a single cell holding "Key: Value".
                    foreach (string reportHeaderKey in ReportHeaders.Keys)
                    {
                        Cell reportHeaderCell = new Cell();
                        Row rowRH = new Row();
                        CellValue reportHeaderName = new CellValue();
                        ExcelReportwriter.WriteStartElement(rowRH);

                        ReportHeaders.TryGetValue(reportHeaderKey, out reportHeaderValue);

                        reportHeaderCell.DataType = CellValues.String;

                        if (this.DualGridOption)
                        {
                            // In dual-grid mode the "Number of Records" value, matched ignoring
                            // case, holds one count per grid separated by '|'. With "120|45",
                            // count 0 writes 120 and count 1 writes 45. A value without '|' makes
                            // rcnt[1] throw on the second grid, which the outer catch logs. From
                            // count 2 on, the whole value is written.
                            if (string.Equals(reportHeaderKey, "Number of Records", StringComparison.InvariantCultureIgnoreCase))
                            {
                                string[] rcnt = reportHeaderValue.Split('|');
                                if (count == 0)
                                {
                                    reportHeaderValue = rcnt[0];
                                }
                                else if (count == 1)
                                {
                                    reportHeaderValue = rcnt[1];
                                }

                                reportHeaderName.Text = reportHeaderKey + ": " + reportHeaderValue;

                            }
                            else
                            {
                                reportHeaderName.Text = reportHeaderKey + ": " + reportHeaderValue;
                            }
                        }
                        else
                        {
                            reportHeaderName.Text = reportHeaderKey + ": " + reportHeaderValue;
                        }

                        reportHeaderCell.Append(reportHeaderName);
                        ExcelReportwriter.WriteElement(reportHeaderCell);
                        ExcelReportwriter.WriteEndElement();

                        reportHeaderName = null;
                        rowRH = null;
                        reportHeaderCell = null;
                    }
                    // Empty row after the headers, counted by the + 1 below.
                    ExcelReportwriter.WriteStartElement(row1);
                    ExcelReportwriter.WriteEndElement();
                    // Example: three headers add four rows here, so after the product block the
                    // count reaches 6.
                    AddedRowIndex += ReportHeaders.Count + 1;

                    row1 = null;
                }
                if (!IsReportInitialized)
                {
                    IsReportInitialized = true;

                    // count rises here, after the headers have used it, so the first grid's
                    // headers read part 0 of "Number of Records". Clearing the three flags makes
                    // the next call write its own product line, headers and field-name row.
                    if (DualGridOption == true)
                    {
                        count += 1;
                        IsProductInfoWritten = false;
                        IsHeaderWritten = false;
                        IsReportInitialized = false;
                    }

                    // Write Information about Field Name information as Item file (holding the actual element values)
                    Row row = new Row();
                    ExcelReportwriter.WriteStartElement(row);
                    // The field-name row follows the headers list as given, so it lines up with
                    // the data cells, which are written in the same order.
                    foreach (string Fieldname in headers)
                    {
                        Cell refCell = new Cell();
                        refCell.DataType = CellValues.String;
                        CellValue oCell = new CellValue();
                        oCell.Text = Fieldname;
                        refCell.Append(oCell);
                        ExcelReportwriter.WriteElement(refCell);
                        refCell = null;
                        oCell = null;
                    }

                    row = null;

                    ExcelReportwriter.WriteEndElement();
                    AddedRowIndex += 1;

                    // The error row, when given, sits directly under the field names and is
                    // written whether or not the reader returns any rows.
                    if (!string.IsNullOrEmpty(errorMessage))
                    {
                        Row errorRow = new Row();
                        ExcelReportwriter.WriteStartElement(errorRow);

                        Cell errorCell = new Cell();
                        errorCell.DataType = CellValues.String;
                        CellValue errorValue = new CellValue();
                        errorValue.Text = errorMessage;
                        errorCell.Append(errorValue);
                        ExcelReportwriter.WriteElement(errorCell);

                        ExcelReportwriter.WriteEndElement();
                        AddedRowIndex += 1;
                    }
                }

                // Each record becomes one row. Rows and cells carry no index or reference, so
                // Excel places them in sequence from the first column.
                while (dataReader.Read())
                {
                    Row row = new Row();
                    ExcelReportwriter.WriteStartElement(row);

                    foreach (string Fieldname in headers)
                    {
                        Cell refCell = new Cell();
                        // The indexer throws IndexOutOfRangeException for a name that is not a
                        // reader column, which ends the call through the outer catch. A SQL NULL
                        // comes back as DBNull, which Convert.ToString turns into an empty string.
                        Type type = dataReader[Fieldname].GetType();
                        CellValue = Convert.ToString(dataReader[Fieldname]);

                        // Values that would not parse as XML element content, such as text
                        // containing '<' or a lone '&', are written as inline text, which the
                        // writer escapes. Only values holding characters that XML does not allow
                        // go through XmlConvert.EncodeName, which gives _xHHHH_ escapes.
                        if (IsValidvalue(CellValue) == true)
                        {
                            // Strings and DateTimes become inline-string cells; a DateTime is
                            // written as its culture-formatted text, not as an Excel date serial.
                            if (type.Equals(typeof(string)) | type.Equals(typeof(DateTime)))
                            {
                                refCell = InsertCell(CellValue);
                            }
                            else if (type.Equals(typeof(bool)))
                            {
                                // Booleans become boolean-typed cells whose value is the SDK's
                                // text for the parsed bool.
                                refCell.DataType = CellValues.Boolean;
                                CellValue obolCell = new CellValue();
                                obolCell.Text = BooleanValue.FromBoolean(Convert.ToBoolean(CellValue)).InnerText;
                                refCell.Append(obolCell);
                            }
                            else
                            {
                                // Every other type, numbers and DBNull included, becomes a cell
                                // with no data type, which Excel reads as a number; DBNull gives
                                // an empty value.
                                refCell = InsertCellwithCellRef(CellValue);
                            }
                            ExcelReportwriter.WriteElement(refCell);
                        }
                        else
                        {
                            // This branch ignores the column type and always writes inline text.
                            // Example: "a<b" fails the parse but holds only legal characters, so
                            // it is written unchanged and the writer escapes the '<'.
                            refCell = InsertCell(CellValue.Any(c => !XmlConvert.IsXmlChar(c) && !char.IsSurrogate(c)) ? XmlConvert.EncodeName(CellValue) : CellValue);
                            ExcelReportwriter.WriteElement(refCell);
                        }
                        CellValue = "";
                        refCell = null;
                    }

                    row = null;
                    // Counts the data row toward the sheet cap. With three headers and no error
                    // row, the first data row brings the count to 8.
                    AddedRowIndex += 1;

                    // When the cap is reached, the record just written stays on the full sheet and
                    // output moves to the next part.
                    if (AddedRowIndex >= maxRowsPerSheet)
                    {
                        myDoc.WorkbookPart.GetIdOfPart(this.worksheetPartItem);
                        this.StartIndex += 1;
                        this.AddedRowIndex = 0;

                        // Items.Count > StartIndex means another worksheet part exists at the new
                        // index; otherwise the export stops below.
                        if (this.StartIndex > 0 && this.Items.Count > this.StartIndex)
                        {
                            // The new sheet's count starts at 2; the field-name row written below
                            // does not add to it.
                            this.AddedRowIndex = 2;
                            IsReportInitialized = false;

                            // The data row opened above is still open here: the first end tag
                            // closes it, the second closes SheetData, and Close flushes the
                            // writer.
                            ExcelReportwriter.WriteEndElement();
                            ExcelReportwriter.WriteEndElement();
                            ExcelReportwriter.Close();

                            // AddNextWorksheet saves and reopens the file with one more sheet
                            // appended and refreshes Items, so a later switch still finds a part
                            // at the next index.
                            AddNextWorksheet();
                            // Targets the part at the new StartIndex and starts a fresh Worksheet
                            // and SheetData in it.
                            this.worksheetPartItem = Items[(int)this.StartIndex];

                            this.ExcelReportwriter = OpenXmlWriter.Create(worksheetPartItem);

                            this.ExcelReportwriter.WriteStartElement(new Worksheet());
                            this.ExcelReportwriter.WriteStartElement(new SheetData());

                            //Write header Info in each Excel Sheet
                            if (!IsReportInitialized)
                            {
                                IsReportInitialized = true;

                                Row row1 = new Row();
                                ExcelReportwriter.WriteStartElement(row1);
                                // Repeats the field-name row at the top of the new sheet; the
                                // product line and report headers are not repeated.
                                foreach (string Fieldname in headers)
                                {
                                    Cell refCell = new Cell();
                                    refCell.DataType = CellValues.String;
                                    CellValue oCell = new CellValue();
                                    oCell.Text = Fieldname;
                                    refCell.Append(oCell);
                                    ExcelReportwriter.WriteElement(refCell);

                                    refCell = null;
                                    oCell = null;
                                }

                                ExcelReportwriter.WriteEndElement();

                                row1 = null;

                            }
                            // Opens an empty row so that the WriteEndElement after this block,
                            // which normally closes the data row, stays balanced.
                            ExcelReportwriter.WriteStartElement(new Row());
                        }
                        else
                        {
                            // With no part left at StartIndex, the loop ends before the remaining
                            // records are read.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "AppendDatareaderforSQL", "Exiting since there are no more sheets to fill data");
                            break;
                        }
                    }
                    ExcelReportwriter.WriteEndElement();

                    // The cap is checked after the row is complete, so with EVAL_RECORD_COUNT 100
                    // and a fresh counter, the loop stops right after the 100th record.
                    if (IsEval)
                    {
                        EvalCounter += 1;
                        if (EvalCounter >= EVAL_RECORD_COUNT)
                        {
                            EvalLimiter = true;
                            break;
                        }
                    }

                    CellValue = "";
                }
                // After the first dual-grid call count is 1, so that grid is closed out and the
                // file saved here. The second call leaves count at 2 and relies on
                // EndReportProcessing.
                if (DualGridOption == true && count == 1)
                {
                    ExcelReportwriter.WriteEndElement();
                    ExcelReportwriter.WriteEndElement();
                    ExcelReportwriter.Close();
                    ExcelReportwriter.Dispose();
                    myDoc.Close();
                }
            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "AppendDatareaderforSQL", ex.Message);
            }
        }

        /// <summary>
        /// Builds an inline-string cell, so the text is stored in the cell itself rather than in a
        /// shared string table; the writer escapes XML-special characters in it.
        /// </summary>
        private Cell InsertCell(string value)
        {
            Cell cell = new Cell();
            cell.DataType = CellValues.InlineString;
            InlineString inlineString = new InlineString();
            Text text = new Text();
            text.Text = value;
            inlineString.AppendChild<Text>(text);
            cell.AppendChild<InlineString>(inlineString);
            return cell;
        }
        /// <summary>
        /// Builds a cell holding value with no data type and no reference, so Excel reads the text
        /// as a number.
        /// </summary>
        private Cell InsertCellwithCellRef(string value)
        {
            Cell cell = new Cell();
            CellValue cellValue = new CellValue();
            cellValue.Text = value;
            cell.AppendChild<CellValue>(cellValue);
            return cell;
        }
        /// <summary>
        /// Returns whether Value, wrapped in a Root element, parses as XML content. "a&lt;b" and
        /// "Tom &amp; Jerry" return false, while "5", "a &amp;amp; b" and null (which formats to an
        /// empty Root) return true. Each false result also writes a log entry, so such values log
        /// once per cell.
        /// </summary>
        public bool IsValidvalue(string Value)
        {
            try { XElement.Parse(string.Format("<Root>{0}</Root>", Value)); }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "IsValidvalue", ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Closes myDoc, which saves what was written, adds one more sheet to the file by path,
        /// reopens it, and points a new writer with open Worksheet and SheetData tags at the part
        /// at StartIndex.
        /// </summary>
        private void AddNextWorksheet()
        {
            this.myDoc.Close();
            for (int i = 1; i <= 1; i++)
            {
                InsertNewWorksheets(this.InputFileName);
                Items = workbookPart.WorksheetParts.Select(it => it).ToList();
                // myDoc was closed above, so the file is opened again; the part list read from it
                // now includes the sheet just added.
                this.myDoc = SpreadsheetDocument.Open(this.InputFileName, true);
                workbookPart = myDoc.WorkbookPart;
                Items = workbookPart.WorksheetParts.Select(it => it).ToList();
                if (Items.Count > 0)
                {
                    this.worksheetPartItem = Items[(int)this.StartIndex];
                }


                this.ExcelReportwriter = OpenXmlWriter.Create(worksheetPartItem);

                this.ExcelReportwriter.WriteStartElement(new Worksheet());
                this.ExcelReportwriter.WriteStartElement(new SheetData());
            }
        }
        /// <summary>
        /// Same steps as InsertWorksheet, logged under its own name: adds an empty worksheet part
        /// and a Sheet entry numbered one past the highest SheetId, then saves on disposal.
        /// </summary>
        public void InsertNewWorksheets(string docName)
        {
            try
            {
                // Open the document for editing.
                using (SpreadsheetDocument document = SpreadsheetDocument.Open(docName, true))
                {
                    WorkbookPart workbookPart = document.WorkbookPart;
                    WorksheetPart newWorksheetPart = workbookPart.AddNewPart<WorksheetPart>();
                    newWorksheetPart.Worksheet = new Worksheet(new SheetData());
                    newWorksheetPart.Worksheet.Save();

                    Sheets sheets = document.WorkbookPart.Workbook.GetFirstChild<Sheets>();
                    string relationshipId = workbookPart.GetIdOfPart(newWorksheetPart);

                    uint sheetId = 1;
                    if (sheets.Elements<Sheet>().Count() > 0)
                    {
                        sheetId =
                            sheets.Elements<Sheet>().Select(s => s.SheetId.Value).Max() + 1;
                    }

                    string sheetName = "Sheet" + sheetId;

                    Sheet sheet = new Sheet() { Id = relationshipId, SheetId = sheetId, Name = sheetName };
                    sheets.Append(sheet);
                    document.WorkbookPart.Workbook.Save();
                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "InsertNewWorksheets", ex.Message);
            }
        }

        /// <summary>
        /// Closes the SheetData and Worksheet opened by the current writer, flushes and disposes
        /// the writer, then closes myDoc, which saves the file. It must follow the last append;
        /// errors are logged and not rethrown.
        /// </summary>
        public void EndReportProcessing()
        {
            try
            {
                this.ExcelReportwriter.WriteEndElement();
                this.ExcelReportwriter.WriteEndElement();
                this.ExcelReportwriter.Close();
                this.ExcelReportwriter.Dispose();

                this.myDoc.Close();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, "EndReportProcessing", ex.Message);
            }
        }
    }



}
