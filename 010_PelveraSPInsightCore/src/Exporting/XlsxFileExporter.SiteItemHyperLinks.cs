/*
 * Adds internal hyperlinks to column B of an existing workbook's first worksheet part, each
 * pointing at cell A1 of a named detail sheet. Every public method opens the workbook file named
 * by excelFileName for writing and checks the cancellation token once. It then appends Hyperlink
 * elements to the sheet's Hyperlinks collection, creating and attaching one if the sheet has none,
 * and saves and closes the document. The two multi-link methods first load the job's list rows
 * through a SharePointContext built from connectionString and sum child counts, so optional links
 * are written only when matching detail data exists. Links fill consecutive rows from B4, so each
 * link's cell depends on how many links were written before it.
 */
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using A = DocumentFormat.OpenXml.Drawing;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Color = DocumentFormat.OpenXml.Spreadsheet.Color;
using DocumentFormat.OpenXml;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Writes the links for the full site report: eight fixed links for site and list sheets,
        /// followed by up to five list-detail links whose presence depends on the job's data. jobId
        /// filters the Lists table; when it is omitted it is null, and that null is what the query
        /// compares against.
        /// </summary>
        public void SitesHyperLinks(CancellationToken cancellationToken, int? jobId = null)
        {
            // The workbook is opened before the try block, so a failure to open the file reaches
            // the caller, while failures after this point do not.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                // Any exception thrown inside is caught and discarded, so the caller receives no
                // signal and the Save call below is not reached.
                try
                {
                    // Cancellation is checked once, before any query or edit; a cancellation
                    // requested after this point does not stop the method.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // A new context is created per call from the exporter's connectionString
                        // and reads only the lists belonging to the given job.
                        SharePointContext context = new SharePointContext(connectionString);
                        // ToList loads the job's lists into memory so the loop below can walk each
                        // one and read its child collections.
                        List<Models.DataModels.List> ListContent = context.Lists.Where(m => m.JobId == jobId).ToList();
                        // Each counter starts at zero and ends as the total across all of the
                        // job's lists; a job with no lists leaves every counter at zero, so only
                        // the fixed links are written.
                        int CountContentTypes = default(int);
                        int CountLists = default(int);
                        int CountEventRecievers = default(int);
                        int CountViews = default(int);
                        int CountWorkFlow = default(int);
                        int CountCustomActions = default(int);
                        int CountForms = default(int);
                        // For example, two lists with 0 and 3 views give CountViews = 3, which is
                        // enough to add the List Views link; the totals only matter as zero or
                        // non-zero.
                        foreach (var item in ListContent)
                        {
                            CountContentTypes += item.ListContentTypes.Count();
                            CountLists += item.ListFields.Count();
                            CountEventRecievers += item.ListEventReceivers.Count();
                            CountViews += item.ListViews.Count();
                            CountWorkFlow += item.ListWorkflowAssociations.Count();
                            CountCustomActions += item.ListUserCustomActions.Count();
                            CountForms += item.ListForms.Count();
                        }
                        {
                            // First returns the first worksheet part in the package's part
                            // collection, which this method edits as the summary sheet; a workbook
                            // with no worksheet parts makes First throw, and the catch below
                            // swallows that exception.
                            WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                            {
                                // New links are added to the hyperlinks element on the summary
                                // sheet, which is created if the sheet holds none.
                                Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                                // reference is the row number in column B; the eight fixed links
                                // take B4 through B11, leaving reference at 12 for the first
                                // optional link.
                                int reference = 4;
                                // Each Hyperlink gets a Reference, the cell on this sheet that
                                // carries the link, and a Location, the place in the workbook it
                                // jumps to.
                                Hyperlink hyperlink = new Hyperlink();
                                hyperlink.Reference = "B" + reference;
                                // Location holds a reference inside the workbook, sheet name then
                                // cell, so these links need no relationship part.
                                hyperlink.Location = "Sites!A1";
                                worksheetHyperlinks.Append(hyperlink);
                                reference++;
                                Hyperlink hyperlink1 = new Hyperlink();
                                hyperlink1.Reference = "B" + reference;
                                // Sheet names that contain spaces are wrapped in single quotes, as
                                // the spreadsheet reference syntax requires; single-word names
                                // such as Sites and Groups are left bare.
                                hyperlink1.Location = "'Site Features'!A1";
                                worksheetHyperlinks.Append(hyperlink1);
                                reference++;
                                Hyperlink hyperlink2 = new Hyperlink();
                                hyperlink2.Reference = "B" + reference;
                                hyperlink2.Location = "'Site Columns'!A1";
                                worksheetHyperlinks.Append(hyperlink2);
                                reference++;
                                Hyperlink hyperlink3 = new Hyperlink();
                                hyperlink3.Reference = "B" + reference;
                                hyperlink3.Location = "Groups!A1";
                                worksheetHyperlinks.Append(hyperlink3);
                                reference++;
                                Hyperlink hyperlink4 = new Hyperlink();
                                hyperlink4.Reference = "B" + reference;
                                hyperlink4.Location = "'Site Content Types'!A1";
                                worksheetHyperlinks.Append(hyperlink4);
                                reference++;
                                Hyperlink hyperlink5 = new Hyperlink();
                                hyperlink5.Reference = "B" + reference;
                                hyperlink5.Location = "'List and Libraries'!A1";
                                worksheetHyperlinks.Append(hyperlink5);
                                reference++;
                                Hyperlink hyperlink6 = new Hyperlink();
                                hyperlink6.Reference = "B" + reference;
                                hyperlink6.Location = "'List Content Types'!A1";
                                worksheetHyperlinks.Append(hyperlink6);
                                reference++;
                                Hyperlink hyperlink7 = new Hyperlink();
                                hyperlink7.Reference = "B" + reference;
                                hyperlink7.Location = "'List Columns'!A1";
                                worksheetHyperlinks.Append(hyperlink7);
                                reference++;
                                // Each optional link is written only when its total is above zero
                                // and advances reference only then, so skipped links leave no
                                // gaps: with no event receivers but some views, the List Views
                                // link lands on B12.
                                if (CountEventRecievers > 0)
                                {
                                    Hyperlink hyperlink8 = new Hyperlink();
                                    hyperlink8.Reference = "B" + reference;
                                    hyperlink8.Location = "'List Event Recievers'!A1";
                                    worksheetHyperlinks.Append(hyperlink8);
                                    reference++;
                                }
                                if (CountViews > 0)
                                {
                                    Hyperlink hyperlink9 = new Hyperlink();
                                    hyperlink9.Reference = "B" + reference;
                                    hyperlink9.Location = "'List Views'!A1";
                                    worksheetHyperlinks.Append(hyperlink9);
                                    reference++;
                                }
                                if (CountWorkFlow > 0)
                                {
                                    Hyperlink hyperlink10 = new Hyperlink();
                                    hyperlink10.Reference = "B" + reference;
                                    hyperlink10.Location = "'List Workflow Association'!A1";
                                    worksheetHyperlinks.Append(hyperlink10);
                                    reference++;
                                }
                                if (CountCustomActions > 0)
                                {
                                    Hyperlink hyperlink11 = new Hyperlink();
                                    hyperlink11.Reference = "B" + reference;
                                    hyperlink11.Location = "'List User CustomerAction'!A1";
                                    worksheetHyperlinks.Append(hyperlink11);
                                    reference++;
                                }
                                // With all five optional links present, this last one lands on B16
                                // and reference ends at 17.
                                if (CountForms > 0)
                                {
                                    Hyperlink hyperlink12 = new Hyperlink();
                                    hyperlink12.Reference = "B" + reference;
                                    hyperlink12.Location = "'List Forms'!A1";
                                    worksheetHyperlinks.Append(hyperlink12);
                                    reference++;
                                }
                                // A Hyperlinks element read from the sheet already has a parent,
                                // so only a newly created one is attached here; the library
                                // rejects appending an element that already sits in a tree. Append
                                // adds it after the worksheet's existing children.
                                if (worksheetHyperlinks.Parent == null)
                                    wsPart.Worksheet.Append(worksheetHyperlinks);
                                // Workbook.Save writes only the workbook part's XML; the edited
                                // worksheet part is written when Close saves the package, which
                                // the SDK does by default for documents opened for editing.
                                ssDoc.WorkbookPart.Workbook.Save();
                                ssDoc.Close();
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        /// <summary>
        /// Writes the link for a report whose single detail sheet is Site Features. It uses the
        /// same open, cancellation check and swallowed-exception pattern as SitesHyperLinks but
        /// makes no database query.
        /// </summary>
        public void SiteFeaturesHyperLinks(CancellationToken cancellationToken)
        {
            // Open the document for editing.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // As in SitesHyperLinks, the first worksheet part in the package is the
                        // sheet that receives the link.
                        WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                        // Uses the summary sheet's hyperlinks element, created if missing. The
                        // single link always goes to B4, because this report has only one detail
                        // sheet to point to.
                        Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B4";
                        hyperlink.Location = "'Site Features'!A1";
                        worksheetHyperlinks.Append(hyperlink);
                        // Only a newly created Hyperlinks element needs attaching; one found on
                        // the sheet is already in place.
                        if (worksheetHyperlinks.Parent == null)
                            wsPart.Worksheet.Append(worksheetHyperlinks);
                        ssDoc.WorkbookPart.Workbook.Save();
                        ssDoc.Close();
                    }
                }
                catch (Exception)
                {
                }

            }
        }
        /// <summary>
        /// Same single-link pattern as SiteFeaturesHyperLinks, pointing B4 at the Site Columns
        /// sheet.
        /// </summary>
        public void SiteColumnsHyperLinks(CancellationToken cancellationToken)
        {
            // Open the document for editing.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                        // Reuses the sheet's Hyperlinks element when present, otherwise builds one
                        // that is attached below.
                        Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B4";
                        hyperlink.Location = "'Site Columns'!A1";
                        worksheetHyperlinks.Append(hyperlink);
                        if (worksheetHyperlinks.Parent == null)
                            wsPart.Worksheet.Append(worksheetHyperlinks);
                        ssDoc.WorkbookPart.Workbook.Save();
                        ssDoc.Close();
                    }
                }
                catch (Exception)
                {
                }

            }
        }
        /// <summary>
        /// Same single-link pattern, pointing B4 at the Groups sheet.
        /// </summary>
        public void GroupsHyperLinks(CancellationToken cancellationToken)
        {
            // Open the document for editing.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                        Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B4";
                        // Groups has no space, so its sheet name needs no quotes in the location.
                        hyperlink.Location = "Groups!A1";
                        worksheetHyperlinks.Append(hyperlink);
                        if (worksheetHyperlinks.Parent == null)
                            wsPart.Worksheet.Append(worksheetHyperlinks);
                        ssDoc.WorkbookPart.Workbook.Save();
                        ssDoc.Close();
                    }
                }
                catch (Exception)
                {
                }

            }
        }
        /// <summary>
        /// Same single-link pattern, pointing B4 at the Site Content Types sheet.
        /// </summary>
        public void SiteContentTypeHyperLinks(CancellationToken cancellationToken)
        {
            // Open the document for editing.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                        Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B4";
                        hyperlink.Location = "'Site Content Types'!A1";
                        worksheetHyperlinks.Append(hyperlink);
                        if (worksheetHyperlinks.Parent == null)
                            wsPart.Worksheet.Append(worksheetHyperlinks);
                        // Saving and closing happen inside the cancellation branch, so a cancelled
                        // call leaves the file as it was opened.
                        ssDoc.WorkbookPart.Workbook.Save();
                        ssDoc.Close();
                    }
                }
                catch (Exception)
                {
                }

            }
        }
        /// <summary>
        /// Writes the links for the list-level report: three fixed list links followed by the same
        /// five data-dependent links as SitesHyperLinks. jobId has no default here, so callers must
        /// pass it explicitly, though it may still be null.
        /// </summary>
        public void ListTypeHyperLinks(CancellationToken cancellationToken, int? jobId)
        {
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        SharePointContext context = new SharePointContext(connectionString);
                        // Loads the job's lists and sums their child collections exactly as
                        // SitesHyperLinks does, so both methods make the same include-or-skip
                        // choice for a given job.
                        List<Models.DataModels.List> ListContent = context.Lists.Where(m => m.JobId == jobId).ToList();
                        int CountContentTypes = default(int);
                        int CountLists = default(int);
                        int CountEventRecievers = default(int);
                        int CountViews = default(int);
                        int CountWorkFlow = default(int);
                        int CountCustomActions = default(int);
                        int CountForms = default(int);
                        foreach (var item in ListContent)
                        {
                            CountContentTypes += item.ListContentTypes.Count();
                            CountLists += item.ListFields.Count();
                            CountEventRecievers += item.ListEventReceivers.Count();
                            CountViews += item.ListViews.Count();
                            CountWorkFlow += item.ListWorkflowAssociations.Count();
                            CountCustomActions += item.ListUserCustomActions.Count();
                            CountForms += item.ListForms.Count();
                        }
                        {
                            WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                            {
                                Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                                // Starting at row 4, the three fixed links take B4 to B6, so the
                                // first optional link present lands on B7.
                                int reference = 4;
                                Hyperlink hyperlink = new Hyperlink();
                                hyperlink.Reference = "B" + reference;
                                hyperlink.Location = "'List and Libraries'!A1";
                                worksheetHyperlinks.Append(hyperlink);
                                reference++;
                                Hyperlink hyperlink1 = new Hyperlink();
                                hyperlink1.Reference = "B" + reference;
                                hyperlink1.Location = "'List Content Types'!A1";
                                worksheetHyperlinks.Append(hyperlink1);
                                reference++;
                                Hyperlink hyperlink2 = new Hyperlink();
                                hyperlink2.Reference = "B" + reference;
                                hyperlink2.Location = "'List Columns'!A1";
                                worksheetHyperlinks.Append(hyperlink2);
                                reference++;
                                // Example: with event receivers and forms present but no views,
                                // workflows or custom actions, event receivers go to B7 and forms
                                // to B8.
                                if (CountEventRecievers > 0)
                                {
                                    Hyperlink hyperlink3 = new Hyperlink();
                                    hyperlink3.Reference = "B" + reference;
                                    hyperlink3.Location = "'List Event Recievers'!A1";
                                    worksheetHyperlinks.Append(hyperlink3);
                                    reference++;
                                }
                                if (CountViews > 0)
                                {
                                    Hyperlink hyperlink4 = new Hyperlink();
                                    hyperlink4.Reference = "B" + reference;
                                    hyperlink4.Location = "'List Views'!A1";
                                    worksheetHyperlinks.Append(hyperlink4);
                                    reference++;
                                }
                                if (CountWorkFlow > 0)
                                {
                                    Hyperlink hyperlink5 = new Hyperlink();
                                    hyperlink5.Reference = "B" + reference;
                                    hyperlink5.Location = "'List Workflow Association'!A1";
                                    worksheetHyperlinks.Append(hyperlink5);
                                    reference++;
                                }
                                if (CountCustomActions > 0)
                                {
                                    Hyperlink hyperlink6 = new Hyperlink();
                                    hyperlink6.Reference = "B" + reference;
                                    hyperlink6.Location = "'List User CustomerAction'!A1";
                                    worksheetHyperlinks.Append(hyperlink6);
                                    reference++;
                                }
                                if (CountForms > 0)
                                {
                                    Hyperlink hyperlink7 = new Hyperlink();
                                    hyperlink7.Reference = "B" + reference;
                                    hyperlink7.Location = "'List Forms'!A1";
                                    worksheetHyperlinks.Append(hyperlink7);
                                    reference++;
                                }
                                // As above, only a Hyperlinks element created in this call is
                                // attached to the worksheet.
                                if (worksheetHyperlinks.Parent == null)
                                    wsPart.Worksheet.Append(worksheetHyperlinks);
                                ssDoc.WorkbookPart.Workbook.Save();
                                ssDoc.Close();
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        /// <summary>
        /// Same single-link pattern, pointing B4 at the List Content Types sheet; it reads no
        /// database data.
        /// </summary>
        public void ListContentTypesHyperLinks(CancellationToken cancellationToken)
        {
            // Open the document for editing.
            using (SpreadsheetDocument ssDoc = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart wsPart = ssDoc.WorkbookPart.WorksheetParts.First();
                        Hyperlinks worksheetHyperlinks = wsPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B4";
                        hyperlink.Location = "'List Content Types'!A1";
                        worksheetHyperlinks.Append(hyperlink);
                        if (worksheetHyperlinks.Parent == null)
                            wsPart.Worksheet.Append(worksheetHyperlinks);
                        // Save and Close both sit inside the try, so an exception before this
                        // point means the edits are not saved.
                        ssDoc.WorkbookPart.Workbook.Save();
                        ssDoc.Close();
                    }
                }
                catch (Exception)
                {
                }

            }
        }

    }
}
