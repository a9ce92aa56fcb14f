/*
 * Adds internal hyperlinks to the first worksheet part of the exported workbook, so that cells in
 * column B jump to cell A1 of other sheets. Each public method opens the file named by
 * excelFileName for editing and checks the cancellation token once. It then builds a Hyperlinks
 * element holding either one link at B11 or one link per non-statistics key of
 * statisticsdictionary, and hands it to AppendHomeHyperlinks, which merges it into the worksheet
 * in schema order. The workbook is then saved and the document closed, so calls run one after
 * another against the same file and each call's links join those added by earlier calls. Errors
 * raised after the file opens are caught and dropped, while a failure to open the file reaches the
 * caller.
 */
#region Namespace Imports

using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Threading;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Office.CustomUI;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using Ap = DocumentFormat.OpenXml.ExtendedProperties;

#endregion

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// Represents the XLSX exporter object.
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// This method adds the services hyperlink link in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void ServicesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            // The path comes from the excelFileName field, so the workbook must already exist at
            // that path before this method runs.
            string destinationPath = excelFileName;
            // Opening for editing sits outside the try block, so a missing or locked file raises
            // its exception to the caller instead of being swallowed below.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Services Sheet in Home Page
                // Any exception from here on is caught by the empty handler, and the method
                // returns as if it had succeeded; no link is added in that case.
                try
                {
                    // The token is checked once, before any edit; when cancellation has already
                    // been requested the document is opened and disposed with no change made.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // First() takes the first worksheet part the package enumerates, and that
                        // sheet receives the links; a workbook with no worksheet parts throws
                        // InvalidOperationException here, which the catch below absorbs.
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        // A link with only Location set points to a place inside the workbook, so
                        // it needs no relationship entry, unlike a link to an external address.
                        Hyperlink hyperlink = new Hyperlink();
                        // Reference is the cell that carries the link; B11 is the fixed cell used
                        // by every single-link method in this class.
                        hyperlink.Reference = "B11";
                        // The sheet name has no space, so it is written without quotes; compare
                        // FarmSolutionsHyperLinks, where the name is wrapped in single quotes.
                        hyperlink.Location = "Services!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        // Save writes the workbook part, and Close then flushes the package to the
                        // file; the using block afterwards disposes a document that is already
                        // closed.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// Merges a new set of links into a worksheet while keeping the child order that the
        /// spreadsheet schema requires. If the sheet already has a Hyperlinks element, each new
        /// link is copied into it; otherwise the passed element itself is placed before the first
        /// child that must come after hyperlinks, or at the end when no such child exists. Existing
        /// links are left as they are, and new ones are added after them.
        /// </summary>
        private static void AppendHomeHyperlinks(Worksheet worksheet, Hyperlinks hyperlinks)
        {
            // A worksheet may hold at most one Hyperlinks element, so links from a later call must
            // join the existing one rather than form a second element.
            Hyperlinks existing = worksheet.GetFirstChild<Hyperlinks>();
            if (existing != null)
            {
                // Each link is still a child of the passed collection, so it is cloned deeply
                // before being appended; the Open XML SDK throws when a node that already has a
                // parent is appended elsewhere.
                foreach (Hyperlink link in hyperlinks.Elements<Hyperlink>())
                {
                    existing.Append((Hyperlink)link.CloneNode(true));
                }
                // Returning here leaves the passed collection unattached; only its clones reach
                // the worksheet.
                return;
            }
            // These are the local names of the worksheet children that the schema places after
            // hyperlinks; Excel reports a file whose children are out of order as needing repair,
            // so the new element must go in front of whichever of them appears first.
            string[] following = { "printOptions", "pageMargins", "pageSetup", "headerFooter", "rowBreaks", "colBreaks", "customProperties", "cellWatches", "ignoredErrors", "smartTags", "drawing", "legacyDrawing", "legacyDrawingHF", "drawingHF", "picture", "oleObjects", "controls", "webPublishItems", "tableParts", "extLst" };
            // Children are scanned in document order, so next is the earliest child that must
            // follow hyperlinks; for a sheet holding sheetData, pageMargins and drawing, next is
            // pageMargins.
            OpenXmlElement next = worksheet.ChildElements.FirstOrDefault(e => following.Contains(e.LocalName));
            if (next != null)
            {
                // In this branch the whole passed collection, not a clone, becomes the worksheet's
                // Hyperlinks element, ahead of next.
                worksheet.InsertBefore(hyperlinks, next);
            }
            else
            {
                // With none of the listed children present, hyperlinks may stand as the last
                // child, so it is appended after sheetData and whatever else already precedes it.
                worksheet.Append(hyperlinks);
            }
        }
        /// <summary>
        /// This method add the hyperlink to farm solutions sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void FarmSolutionsHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            // Follows the same steps as ServicesHyperLinks, with Farm Solutions as the target
            // sheet.
            string destinationPath = excelFileName;
            // As in the other methods, an open failure here is not caught and reaches the caller.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Farm Solutions Sheet in Home Page
                try
                {
                    // A cancelled token skips every edit, and the document is disposed unchanged.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // The link goes to the same first worksheet part as every other method
                        // here, so all calls add to one sheet's links.
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // A sheet name containing a space must be wrapped in single quotes inside
                        // a reference, giving 'Farm Solutions'!A1; without the quotes the target
                        // could not be resolved.
                        hyperlink.Location = "'Farm Solutions'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        // The save and close come after the merge so that the new link is part of
                        // what is written to the file.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the Web Application Sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void WebApplicationHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            // Unlike the single-link methods, this one adds one link per kept entry of
            // statisticsdictionary, and the row of the first link depends on IsContainer.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                #region Adding Hyperlink in Web Application Sheet
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // The links are placed on the first worksheet part, not on a sheet chosen
                        // by name.
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        int i;
                        // IsContainer selects the starting row: 11 when true, 127 otherwise.
                        if (IsContainer)
                        {
                            i = 11;
                        }
                        else
                        {
                            i = 127;
                        }
                        Hyperlink hyperlink;
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        // Links follow the enumeration order of statisticsdictionary, so each kept
                        // key's row is the start row plus its position among the kept keys.
                        foreach (KeyValuePair<string, int?> item in statisticsdictionary)
                        {
                            // Keys containing "Statistics" get no link and use up no row; with
                            // IsContainer true and keys "Statistics", "Web Applications", "Sites",
                            // the links are B11 to 'Web Applications'!A1 and B12 to Sites!A1.
                            if (!item.Key.Contains("Statistics"))
                            {
                                hyperlink = new Hyperlink();
                                // The reference is column B plus the current row number, such as
                                // "B127" for the first kept key when IsContainer is false.
                                hyperlink.Reference = "B" + i;
                                // Only a key containing a space is quoted; the key itself is used
                                // as the sheet name, so it must match a sheet's actual name for
                                // the link to resolve.
                                if (item.Key.Contains(' '))
                                {
                                    hyperlink.Location = "'" + item.Key + "'" + "!A1";
                                }
                                else
                                {
                                    hyperlink.Location = item.Key + "!A1";
                                }
                                /// Appending the Hyperlink to Worksheet Part.
                                Hyperlinks.Append(hyperlink);
                                // The row advances only for keys that received a link, keeping the
                                // kept keys on consecutive rows.
                                i = i + 1;
                            }
                        }
                        // All links for this call are gathered in one Hyperlinks element and
                        // added to the sheet once.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        // Saving happens once, after every key has been handled, so a single open
                        // and close covers all links of this call.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {
                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the ContentDataBases Sheet in excel
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void ContentDataBasesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                try
                {
                    // This link is added only when IsContainer is true as well as not cancelled;
                    // otherwise the file is opened and released with no change.
                    if (!cancellationToken.IsCancellationRequested && IsContainer)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains a space, so it is quoted as 'Content Databases'!A1.
                        hyperlink.Location = "'Content Databases'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        /// <summary>
        /// This method add the hyperlink to the WebApplicationFeatures Sheet in excel
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void WebApplicationFeaturesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Web Application Features Sheet in Excel
                try
                {
                    // Like ContentDataBasesHyperLinks, this method adds its link only when
                    // IsContainer is true.
                    if (!cancellationToken.IsCancellationRequested && IsContainer)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains spaces, so it is wrapped in single quotes.
                        hyperlink.Location = "'Web Application Features'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the site collections in Excel Sheet
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SiteCollectionHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            // Builds the same per-key list as WebApplicationHyperLinks, but the start row for the
            // case where IsContainer is false differs.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                #region Adding Hyperlink in Site Collection Sheet
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        int i;
                        // IsContainer selects the starting row: 11 when true, 76 otherwise.
                        if (IsContainer)
                        {
                            i = 11;
                        }
                        else
                        {
                            i = 76;
                        }
                        Hyperlink hyperlink;
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        // Enumeration order of statisticsdictionary fixes which key lands on which
                        // row.
                        foreach (KeyValuePair<string, int?> item in statisticsdictionary)
                        {
                            // Keys containing "Statistics" are skipped without advancing the row;
                            // with IsContainer false and keys "Sites", "Site Statistics", "Lists",
                            // the links are B76 to Sites!A1 and B77 to Lists!A1.
                            if (!item.Key.Contains("Statistics"))
                            {
                                hyperlink = new Hyperlink();
                                hyperlink.Reference = "B" + i;
                                // A key with a space is quoted, and a key without one is used as
                                // is.
                                if (item.Key.Contains(' '))
                                {
                                    hyperlink.Location = "'" + item.Key + "'" + "!A1";
                                }
                                else
                                {
                                    hyperlink.Location = item.Key + "!A1";
                                }
                                /// Appending the Hyperlink to Worksheet Part.
                                Hyperlinks.Append(hyperlink);
                                // The counter moves on only after a link has been added.
                                i = i + 1;
                            }
                        }
                        // All links of this call go to the sheet in one merge, followed by one
                        // save.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {
                }

                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the SiteTemplates sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void WebTemplatesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Site Templates Sheet in Excel
                try
                {
                    // A single link at B11 to the Site Templates sheet, made only when the token
                    // is not cancelled.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The quoted name must match the sheet's actual title for the link to
                        // resolve.
                        hyperlink.Location = "'Site Templates'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the SiteFeatures sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SiteFeaturesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Site Features Sheet in Excel
                try
                {
                    // Same single-link flow, targeting the Site Features sheet.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains a space, so single quotes surround it.
                        hyperlink.Location = "'Site Features'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the SiteColumns sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SiteColumnsHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Site Columns Sheet in Excel
                try
                {
                    // Same single-link flow, targeting the Site Columns sheet.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains a space, so single quotes surround it.
                        hyperlink.Location = "'Site Columns'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the SiteContentTypes sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SiteContentTypesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Site Content Types Sheet in Excel
                try
                {
                    // Same single-link flow, targeting the Site Content Types sheet.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains spaces, so single quotes surround it.
                        hyperlink.Location = "'Site Content Types'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the Groups Sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void GroupsHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyperlink in Groups Sheet
                try
                {
                    // Same single-link flow, targeting the Groups sheet.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // "Groups" has no space, so it stays unquoted, as Services does in
                        // ServicesHyperLinks.
                        hyperlink.Location = "Groups!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the WebParts Sheet in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void WebPartsHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            string destinationPath = excelFileName;
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(destinationPath, true))
            {
                #region Adding Hyper link to Web Parts Sheet in Excel
                try
                {
                    // Same single-link flow, targeting the Web Parts sheet.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        /// Creating Hyperlink Collection.
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        Hyperlink hyperlink = new Hyperlink();
                        hyperlink.Reference = "B11";
                        // The name contains a space, so single quotes surround it.
                        hyperlink.Location = "'Web Parts'!A1";
                        Hyperlinks.Append(hyperlink);
                        /// Appending the Hyperlink to Worksheet Part.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the sites sheets in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SitesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            // The starting row here depends on the "Sites" entry of statisticsdictionary instead
            // of on IsContainer.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                #region Adding Hyperlink in Sites Sheet
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        int i;
                        // FirstOrDefault yields a default pair with a null Value when no key
                        // equals "Sites", so a missing key and a key mapped to null both lead to
                        // row 136; any non-null count, zero included, gives row 12.
                        if (statisticsdictionary.Where(m => m.Key == "Sites").FirstOrDefault().Value.HasValue)
                        {
                            i = 12;
                        }
                        else
                        {
                            i = 136;
                        }

                        Hyperlink hyperlink;
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        foreach (KeyValuePair<string, int?> item in statisticsdictionary)
                        {
                            // The same filter as the other list methods applies: keys containing
                            // "Statistics" get no link and no row.
                            if (!item.Key.Contains("Statistics"))
                            {
                                hyperlink = new Hyperlink();
                                // With "Sites" holding a value, the first kept key is linked from
                                // B12, the next from B13, and so on.
                                hyperlink.Reference = "B" + i;
                                if (item.Key.Contains(' '))
                                {
                                    hyperlink.Location = "'" + item.Key + "'" + "!A1";
                                }
                                else
                                {
                                    hyperlink.Location = item.Key + "!A1";
                                }
                                /// Appending the Hyperlink to Worksheet Part.
                                Hyperlinks.Append(hyperlink);
                                // The row grows by one per link, so n kept keys occupy n
                                // consecutive rows from the start row.
                                i = i + 1;
                            }
                        }
                        // The merge puts these links after any already on the sheet.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {
                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the hyperlink for the subsites sheets in excel.
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void SubSitesHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                #region Adding Hyperlink in Sub Sites Sheet
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        int i;
                        // The start row is 12 when "Sites" has a value, also 12 when IsContainer
                        // is true, and 137 only when neither holds; with no "Sites" key and
                        // IsContainer false, the first link sits at B137.
                        if (statisticsdictionary.Where(m => m.Key == "Sites").FirstOrDefault().Value.HasValue)
                        {
                            i = 12;
                        }
                        else if (IsContainer)
                        {
                            i = 12;
                        }
                        else
                        {
                            i = 137;
                        }
                        Hyperlink hyperlink;
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        // Each kept key gets one link in column B, in enumeration order.
                        foreach (KeyValuePair<string, int?> item in statisticsdictionary)
                        {
                            if (!item.Key.Contains("Statistics"))
                            {
                                hyperlink = new Hyperlink();
                                hyperlink.Reference = "B" + i;
                                if (item.Key.Contains(' '))
                                {
                                    // Quoting keeps a name with spaces readable as one sheet name
                                    // inside the reference.
                                    hyperlink.Location = "'" + item.Key + "'" + "!A1";
                                }
                                else
                                {
                                    hyperlink.Location = item.Key + "!A1";
                                }
                                /// Appending the Hyperlink to Worksheet Part.
                                Hyperlinks.Append(hyperlink);
                                // Only linked keys advance the row.
                                i = i + 1;
                            }
                        }
                        // The merge and the single save follow once the loop has finished.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {


                }
                #endregion
            }
        }
        /// <summary>
        /// This method add the Hyperlink for the ListsAndLibraries sheets in Excel
        /// </summary>
        /// <param name="cancellationToken">Represents CancellationToken Object.</param>
        public void ListsHyperLinks(CancellationToken cancellationToken = default(CancellationToken))
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                #region Adding Hyperlink in Lists and Libraries Sheet
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetpart = document.WorkbookPart.WorksheetParts.First();
                        int i;
                        // The start row is 11 when the "Lists and Libraries" entry has a non-null
                        // value, also 11 when IsContainer is true, and 100 otherwise; a missing
                        // key behaves like a null value because FirstOrDefault returns a default
                        // pair.
                        if (statisticsdictionary.Where(m => m.Key == "Lists and Libraries").FirstOrDefault().Value.HasValue)
                        {
                            i = 11;
                        }
                        else if (IsContainer)
                        {
                            i = 11;
                        }
                        else
                        {
                            i = 100;
                        }
                        Hyperlink hyperlink;
                        Hyperlinks Hyperlinks = new Hyperlinks();
                        foreach (KeyValuePair<string, int?> item in statisticsdictionary)
                        {
                            // Keys containing "Statistics" are skipped, so with start row 100 and
                            // keys "Lists and Libraries", "List Statistics", "Sites", the links
                            // are B100 and B101.
                            if (!item.Key.Contains("Statistics"))
                            {
                                hyperlink = new Hyperlink();
                                hyperlink.Reference = "B" + i;
                                if (item.Key.Contains(' '))
                                {
                                    hyperlink.Location = "'" + item.Key + "'" + "!A1";
                                }
                                else
                                {
                                    hyperlink.Location = item.Key + "!A1";
                                }
                                /// Appending the Hyperlink to Worksheet Part.
                                Hyperlinks.Append(hyperlink);
                                // The row moves forward only after a link is added, keeping the
                                // links on consecutive rows.
                                i = i + 1;
                            }
                        }
                        // The gathered links are added to the sheet's Hyperlinks element and then
                        // saved.
                        AppendHomeHyperlinks(worksheetpart.Worksheet, Hyperlinks);
                        // Saving after the merge writes the workbook, and Close then flushes the
                        // package.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                {


                }
                #endregion
            }
        }
    }
}
