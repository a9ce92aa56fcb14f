/*
 * Adds an internal hyperlink to cell B4 of the workbook's first worksheet part, and each public
 * method points it at cell A1 of a different named sheet. Every method opens the file at
 * excelFileName for editing and checks the cancellation token once. It then finds or creates the
 * worksheet's Hyperlinks collection, appends one Hyperlink, saves the workbook and closes the
 * package. The methods share only that file path, so each call reopens and rewrites the file, and
 * calling several of them leaves several entries that all reference B4.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using System.Resources;
using System.Threading;
using System.ServiceModel;
using System.Web;
using System.Web.Configuration;
using Microsoft.SharePoint.Client;

using Pelvera.SharePoint.Remoting;

using DocumentFormat.OpenXml.Drawing.Spreadsheet;
using DocumentFormat.OpenXml.Drawing;
using A = DocumentFormat.OpenXml.Drawing;
using Hyperlink = DocumentFormat.OpenXml.Spreadsheet.Hyperlink;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Unlike the sibling methods, this one places a newly created Hyperlinks element before
        /// PrintOptions, or else before PageMargins. The spreadsheet schema fixes the order of
        /// worksheet child elements, and hyperlinks must come before both.
        /// </summary>
        public void ContentDataBasesHyperLinks(CancellationToken cancellationToken)
        {
            // Opening with isEditable true lets the appended elements be written back to
            // excelFileName. If opening fails, for example because the file is absent or locked,
            // the exception reaches the caller, because the try below has not started yet.
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                // Any exception raised after opening, including a workbook with no worksheet part,
                // is caught and dropped. The caller then gets a normal return, and the file may be
                // unchanged.
                try
                {
                    // Cancellation is checked only here: once past this point the edit runs to the
                    // end, and a cancelled call opens and disposes the file without changing it.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // First() returns the first worksheet part the workbook part enumerates
                        // and throws if there is none.
                        WorksheetPart Worksheet1Part = spreadSheet.WorkbookPart.WorksheetParts.First();

                        Hyperlinks hyperlinks = Worksheet1Part.Worksheet.GetFirstChild<Hyperlinks>();
                        if (hyperlinks == null)
                        {
                            hyperlinks = new Hyperlinks();
                            // PrintOptions is tried first because it comes before PageMargins in
                            // the schema order. When neither exists, the collection goes at the
                            // end of the worksheet.
                            OpenXmlElement next = (OpenXmlElement)Worksheet1Part.Worksheet.GetFirstChild<PrintOptions>()
                                ?? Worksheet1Part.Worksheet.GetFirstChild<PageMargins>();
                            if (next != null)
                                Worksheet1Part.Worksheet.InsertBefore(hyperlinks, next);
                            else
                                Worksheet1Part.Worksheet.Append(hyperlinks);
                        }

                        // The link has a Location but no relationship id, so it points inside the
                        // workbook. The quotes around the sheet name are needed because the name
                        // contains a space.
                        Hyperlink Link = new Hyperlink();
                        Link.Reference = "B4";
                        Link.Location = "'Content Databases'!A1";

                        // An existing B4 entry is neither checked for nor replaced, so repeated
                        // calls add further entries for the same cell.
                        hyperlinks.Append(Link);

                        // Workbook.Save writes the workbook part, and Close ends the package
                        // before the using block disposes it.
                        spreadSheet.WorkbookPart.Workbook.Save();
                        
                        spreadSheet.Close();
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Reuses the worksheet's Hyperlinks element or creates one, and attaches a new one after
        /// all other worksheet children only once it holds the link.
        /// </summary>
        public void SiteSolutionsHyperLinks(CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart Worksheet1Part = spreadSheet.WorkbookPart.WorksheetParts.First();

                        Hyperlinks hyperlinks = Worksheet1Part.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        Hyperlink Link = new Hyperlink();
                        Link.Reference = "B4";
                        Link.Location = "'Site Solutions'!A1";

                        hyperlinks.Append(Link);

                        // Parent is null only for a freshly created collection; an existing one is
                        // already in the worksheet and must not be appended a second time.
                        if (hyperlinks.Parent == null)
                            Worksheet1Part.Worksheet.Append(hyperlinks);

                        spreadSheet.WorkbookPart.Workbook.Save();
                        
                        spreadSheet.Close();
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Same steps as SiteSolutionsHyperLinks, linking B4 to A1 of the 'List Templates' sheet.
        /// </summary>
        public void ListTemplatesHyperLinks(CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart Worksheet1Part = spreadSheet.WorkbookPart.WorksheetParts.First();

                        Hyperlinks hyperlinks = Worksheet1Part.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        Hyperlink Link = new Hyperlink();
                        Link.Reference = "B4";
                        Link.Location = "'List Templates'!A1";

                        hyperlinks.Append(Link);

                        if (hyperlinks.Parent == null)
                            Worksheet1Part.Worksheet.Append(hyperlinks);

                        spreadSheet.WorkbookPart.Workbook.Save();
                        
                        spreadSheet.Close();
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Same steps as SiteSolutionsHyperLinks, linking B4 to A1 of the 'Web Templates' sheet.
        /// </summary>
        public void WebTemplatesHyperLinks(CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart Worksheet1Part = spreadSheet.WorkbookPart.WorksheetParts.First();

                        Hyperlinks hyperlinks = Worksheet1Part.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        Hyperlink Link = new Hyperlink();
                        Link.Reference = "B4";
                        Link.Location = "'Web Templates'!A1";

                        hyperlinks.Append(Link);

                        if (hyperlinks.Parent == null)
                            Worksheet1Part.Worksheet.Append(hyperlinks);

                        spreadSheet.WorkbookPart.Workbook.Save();
                       
                        spreadSheet.Close();
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Same steps as SiteSolutionsHyperLinks, linking B4 to A1 of the 'Web Application
        /// Features' sheet.
        /// </summary>
        public void WebApplicationFeaturesHyperLinks(CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument spreadSheet = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart Worksheet1Part = spreadSheet.WorkbookPart.WorksheetParts.First();

                        Hyperlinks hyperlinks = Worksheet1Part.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();

                        Hyperlink Link = new Hyperlink();
                        Link.Reference = "B4";
                        // The name must match an existing sheet name, including its spaces, or the
                        // link has no target to jump to.
                        Link.Location = "'Web Application Features'!A1";

                        hyperlinks.Append(Link);

                        if (hyperlinks.Parent == null)
                            Worksheet1Part.Worksheet.Append(hyperlinks);

                        spreadSheet.WorkbookPart.Workbook.Save();
                        
                        spreadSheet.Close();
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }
    }
}
