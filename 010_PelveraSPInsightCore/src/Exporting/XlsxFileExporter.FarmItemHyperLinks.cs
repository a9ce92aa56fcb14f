using System;
using System.Linq;
using System.Threading;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        #region public methods

        /// <summary>
        /// This method lets user to create hyperlink in excel worksheet
        /// It created hyperlink for Feature definitions reference
        /// </summary>
        /// <param name="cancellationToken">CancellationToken object sent by caller to cancel the task without freezing the UI Thread</param>
        public void FeatureDefinitionsHyperLinks(System.Threading.CancellationToken cancellationToken)
        {
            // The file is opened for editing even when the export has been cancelled, so
            // cancellation only skips the changes and the document is disposed unchanged.
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    // Cancellation is checked once, before any edit. A cancel that arrives after
                    // this point does not stop the link from being added.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        //Get the first worksheet as in the document it will be the only created sheet
                        WorksheetPart worksheetPart1 = spreadsheetDocument.WorkbookPart.WorksheetParts.First();

                        //Get the hyperlink element
                        Hyperlinks hyperlinks1 = worksheetPart1.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        // The link goes in cell B4 of the first sheet. Location is an internal
                        // jump in the form 'Sheet'!Cell. The sheet name is quoted because it
                        // contains a space, and it must match the tab name exactly or the link
                        // will have no target.
                        Hyperlink hyperlink1 = new Hyperlink() { Reference = "B4", Location = "'Feature Definitions'!A1" };

                        // GetFirstChild returns null when the sheet has no Hyperlinks element. A
                        // new element is then created and added to the sheet below.
                        hyperlinks1.Append(hyperlink1);

                        if (hyperlinks1.Parent == null)
                            worksheetPart1.Worksheet.Append(hyperlinks1);

                        // Every change is made before this save, so an exception thrown earlier
                        // leaves the file on disk as it was.
                        spreadsheetDocument.WorkbookPart.Workbook.Save();

                        // Close comes before the end of the using block. The later Dispose finds
                        // the document already closed.
                        spreadsheetDocument.Close();
                    }
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// This method lets user to create hyperlink in excel worksheet
        /// It created hyperlink for server reference
        /// </summary>
        /// <param name="cancellationToken">CancellationToken object sent by caller to cancel the task without freezing the UI Thread</param>
        public void ServersHyperLinks(System.Threading.CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        //Get the first worksheet as in the document it will be the only created sheet
                        WorksheetPart worksheetPart1 = spreadsheetDocument.WorkbookPart.WorksheetParts.First();

                        //Get the hyperlink element
                        Hyperlinks hyperlinks1 = worksheetPart1.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        // This is the same B4 link as the other methods, but it points to the
                        // Servers sheet. The name has no spaces, so it needs no quotes.
                        Hyperlink hyperlink1 = new Hyperlink() { Reference = "B4", Location = "Servers!A1" };

                        hyperlinks1.Append(hyperlink1);

                        // This uses the same sequence as the Feature Definitions link. Only the
                        // target sheet differs between these methods.
                        if (hyperlinks1.Parent == null)
                            worksheetPart1.Worksheet.Append(hyperlinks1);
                        spreadsheetDocument.WorkbookPart.Workbook.Save();

                        spreadsheetDocument.Close();
                    }
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// This method lets user to create hyperlink in excel worksheet
        /// It created hyperlink for service reference
        /// </summary>
        /// <param name="cancellationToken">CancellationToken object sent by caller to cancel the task without freezing the UI Thread</param>
        public void ServicesHyperLinks(System.Threading.CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        //Get the first worksheet as in the document it will be the only created sheet
                        WorksheetPart worksheetPart1 = spreadsheetDocument.WorkbookPart.WorksheetParts.First();

                        //Get the hyperlink element
                        Hyperlinks hyperlinks1 = worksheetPart1.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        // The target is the Services sheet, which needs no quotes. Any other link
                        // already in B4 stays in the Hyperlinks collection alongside this one.
                        Hyperlink hyperlink1 = new Hyperlink() { Reference = "B4", Location = "Services!A1" };

                        hyperlinks1.Append(hyperlink1);

                        if (hyperlinks1.Parent == null)
                            worksheetPart1.Worksheet.Append(hyperlinks1);

                        spreadsheetDocument.WorkbookPart.Workbook.Save();

                        spreadsheetDocument.Close();
                    }
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// This method lets user to create hyperlink in excel worksheet
        /// It created hyperlink for farm solution reference
        /// </summary>
        /// <param name="cancellationToken">CancellationToken object sent by caller to cancel the task without freezing the UI Thread</param>
        public void FarmSolutionsHyperLinks(System.Threading.CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        //Get the first worksheet as in the document it will be the only created sheet
                        WorksheetPart worksheetPart1 = spreadsheetDocument.WorkbookPart.WorksheetParts.First();

                        //Get the hyperlink element
                        Hyperlinks hyperlinks1 = worksheetPart1.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        // The quotes around Farm Solutions are needed because the sheet name
                        // contains a space.
                        Hyperlink hyperlink1 = new Hyperlink() { Reference = "B4", Location = "'Farm Solutions'!A1" };

                        hyperlinks1.Append(hyperlink1);

                        if (hyperlinks1.Parent == null)
                            worksheetPart1.Worksheet.Append(hyperlinks1);

                        spreadsheetDocument.WorkbookPart.Workbook.Save();

                        spreadsheetDocument.Close();
                    }
                }
                catch (Exception)
                {

                }
            }
        }
        #endregion
    }
}
