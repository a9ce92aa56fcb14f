/*
 * Adds in-workbook hyperlinks to the first worksheet of an existing spreadsheet, each pointing at
 * cell A1 of another named sheet. Site collections and lists for one job are loaded from the
 * SharePoint data context, and their child-item counts decide which optional links are written.
 * Column B links run consecutively from row 33, so each optional link that is skipped moves every
 * later B link up one row. A second set in columns D, E and F uses fixed starting rows and has no
 * optional entries. The workbook is saved only after all links are appended.
 */
using Pelvera.SPInsight.Core.Models.DataModels;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Rewrites the file named by excelFileName in place, so that file must already exist as a
        /// workbook with at least one worksheet part; jobId selects which job's rows are counted.
        /// </summary>
        public void FarmHyperLinks(int? jobId = null, CancellationToken cts = new CancellationToken())
        {
            // Opened editable; the using block disposes the package even when an exception
            // escapes.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    // Cancellation is checked once here, before any query; if it is already
                    // requested the file is opened and disposed without changes, and later
                    // requests are not observed.
                    if (!cts.IsCancellationRequested)
                    {
                        var context = new SharePointContext(connectionString);
                        int x0 = 0, x1 = 0, x2 = 0;

                        // Materialising with ToList runs the query once, and the loop below then
                        // reads navigation collections on each loaded item.
                        List<SiteCollection> lstSc = context.SiteCollections.Where(m => m.JobId == jobId).ToList();


                        // These three totals only act as presence flags: a total above zero adds
                        // the matching optional link, for example any site solution on any site
                        // collection adds the 'Site Solutions' link.
                        foreach (var item in lstSc)
                        {
                            x0 += item.CustomListTemplates.Count;
                            x1 += item.CustomWebTemplates.Count;
                            x2 += item.SiteSolutions.Count;
                        }
                        List<List> lstL = context.Lists.Where(m => m.JobId == jobId).ToList();


                        // y3 to y7 gate the five optional list links further down; y1 and y2 are
                        // summed the same way but no condition below reads them.
                        int y1 = 0, y2 = 0, y3 = 0, y4 = 0, y5 = 0, y6 = 0, y7 = 0;
                        foreach (var item in lstL)
                        {
                            y1 += item.ListContentTypes.Count();
                            y2 += item.ListFields.Count();
                            y3 += item.ListEventReceivers.Count();
                            y4 += item.ListViews.Count();
                            y5 += item.ListWorkflowAssociations.Count();
                            y6 += item.ListUserCustomActions.Count();
                            y7 += item.ListForms.Count();
                        }


                        // The first worksheet part of the package is taken as the summary sheet.
                        // Its Hyperlinks element is created if it is missing.
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First();
                        // An existing Hyperlinks element is reused, so links written here are
                        // added after any already present rather than replacing them.
                        var hyperlinks = worksheetPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();


                        // refNumber is post-incremented on each append, so the eight unconditional
                        // links take B33 through B40 and the next link starts at B41.
                        uint refNumber = 33;
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Feature Definitions'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "Servers!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "Services!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Farm Solutions'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Web Applications'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Content Databases'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Web Application Features'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Site Collections'!A1" });
                        // Worked example: with x0 > 0, x1 == 0 and x2 > 0, 'List Templates' gets
                        // B41, 'Site Solutions' gets B42, and 'Sites' lands on B43 instead of B44.
                        if (x0 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Templates'!A1" });
                        }
                        if (x1 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Web Templates'!A1" });
                        }
                        if (x2 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Site Solutions'!A1" });
                        }

                        // These eight links are always written, at whatever rows follow the
                        // optional site collection links.
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "Sites!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Site Features'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Site Columns'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "Groups!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'Site Content Types'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List and Libraries'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Content Types'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Columns'!A1" });
                        // Same rule for lists: any zero total drops its link, and every link after
                        // it moves up one row.
                        if (y3 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Event Recievers'!A1" });
                        }
                        if (y4 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Views'!A1" });
                        }
                        if (y5 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Workflow Association'!A1" });
                        }
                        if (y6 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List User CustomerAction'!A1" });
                        }
                        if (y7 > 0)
                        {
                            hyperlinks.Append(new Hyperlink { Reference = $"B{refNumber++}", Location = "'List Forms'!A1" });
                        }


                        // The second set ignores where column B ended: it restarts at D17 and
                        // takes D17 to D21.
                        refNumber = 17;
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Feature Definitions'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "Servers!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "Services!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Farm Solutions'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Web Applications'!A1" });
                        // Jumping to 38 places the next three links at D38, D39 and D40, leaving
                        // refNumber at 41.
                        refNumber = 38;
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Content Databases'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Web Application Features'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"D{refNumber++}", Location = "'Site Collections'!A1" });


                        // refNumber keeps counting across the change of column, so these six take
                        // E41 to E46 and the four F links take F47 to F50.
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "Sites!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "'Site Features'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "'Site Columns'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "Groups!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "'Site Content Types'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"E{refNumber++}", Location = "'List and Libraries'!A1" });
                        // Unlike column B, this block writes 'List Event Recievers' and 'List
                        // Forms' without checking y3 or y7.
                        hyperlinks.Append(new Hyperlink { Reference = $"F{refNumber++}", Location = "'List Content Types'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"F{refNumber++}", Location = "'List Columns'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"F{refNumber++}", Location = "'List Event Recievers'!A1" });
                        hyperlinks.Append(new Hyperlink { Reference = $"F{refNumber++}", Location = "'List Forms'!A1" });



                        // A null Parent means the element was created above rather than found in
                        // the worksheet, so it is attached only then; an existing element is
                        // already in the tree and appending it again would give it two parents.
                        if (hyperlinks.Parent == null)
                            worksheetPart.Worksheet.Append(hyperlinks);
                        // Saving the workbook part writes the package changes, and the using block
                        // disposes the document after this explicit Close.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {
                    // The bare throw passes the original exception and stack trace to the caller
                    // after the using block disposes the document.
                    throw;
                }
            }
        }
    }
}
