/*
 * Each public hyperlink method adds one in-workbook link in cell B11 of the first worksheet,
 * pointing at cell A1 of a named report sheet; the file also holds small private helpers. Every
 * hyperlink call reopens the workbook named by excelFileName for editing and checks the
 * cancellation token once. It then builds a Hyperlinks collection holding a single link, passes it
 * with the worksheet to AppendHomeHyperlinks, and saves and closes the file. Because each call
 * opens and closes the file on its own, the calls are independent of one another, but the file
 * must already exist and be openable for writing. The remaining private static methods are
 * one-line projections and predicates shaped to be passed as method groups, and ShowStatus routes
 * progress text to indicator.
 */
#pragma warning disable CS0169
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Runtime.InteropServices;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Links cell B11 of the first worksheet to A1 of the 'List Content Types' sheet. The other
        /// hyperlink methods below repeat exactly these steps and differ only in the target sheet
        /// name.
        /// </summary>
        public void ListContentTypesHyperLinks([Optional] CancellationToken cancellationToken)
        {
            // Open sits outside the try, so a missing, locked or invalid file throws to the
            // caller, while failures after the file is open are swallowed below. The using block
            // disposes the package on every path.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                // Any exception from locating the worksheet, appending the link or saving lands in
                // the empty handler, and the method returns normally without rethrowing or
                // reporting it.
                try
                {
                    // The token is checked only once, before any change; if it is already
                    // cancelled, the file is opened and disposed untouched. A caller that omits
                    // the argument gets default(CancellationToken) through [Optional], which is
                    // never cancelled, so this check always passes.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // First throws InvalidOperationException when the workbook has no
                        // worksheet parts, and the catch absorbs it. With several sheets, the link
                        // goes into whichever worksheet part the package enumerates first.
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        // Reference is the cell that holds the link, and Location is an internal
                        // target in Excel's 'Sheet Name'!Cell form. The single quotes are required
                        // because the sheet name contains spaces, and no relationship id is needed
                        // because the target stays inside the workbook. The link only resolves if
                        // a sheet with that name exists.
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Content Types'!A1"
                        });

                        // The worksheet and the freshly built one-link collection are handed to
                        // AppendHomeHyperlinks, which is where they get attached to the sheet.
                        // Each call builds and passes a new collection.
                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        // Close ends the package here, and the enclosing using then disposes the
                        // already closed document on the way out.
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps as ListContentTypesHyperLinks, linking B11 to A1 of the 'List Columns' sheet.
        /// </summary>
        public void ListColumnsHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Columns'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps, with the link from B11 targeting A1 of the 'List Views' sheet.
        /// </summary>
        public void ListViewsHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Views'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps, with the link from B11 targeting A1 of the 'List Workflow Association'
        /// sheet.
        /// </summary>
        public void ListWorkflowassociationHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Workflow Association'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps, with the link from B11 targeting A1 of the 'List User Customer Action'
        /// sheet.
        /// </summary>
        public void ListUserCustomerActionHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List User Customer Action'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps, with the link from B11 targeting A1 of the 'List Forms' sheet.
        /// </summary>
        public void ListFormsHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Forms'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Same steps, with the link from B11 targeting A1 of the 'List Event Recievers' sheet,
        /// whose name is used exactly as written.
        /// </summary>
        public void EventRecieversHyperLinks([Optional] CancellationToken cancellationToken)
        {
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First<WorksheetPart>();

                        Hyperlinks hyperlinks = new Hyperlinks();
                        hyperlinks.Append(new Hyperlink()
                        {
                            Reference = "B11",
                            Location = "'List Event Recievers'!A1"
                        });

                        AppendHomeHyperlinks(worksheetPart.Worksheet, hyperlinks);

                        // Save the worksheet           
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch(Exception)
                {
                }
            }
        }

        /// <summary>
        /// Releases nothing, because each hyperlink method opens and disposes its own
        /// SpreadsheetDocument within the call, so no document stays open between calls.
        /// </summary>
        public void Dispose()
        {
        }

        /// <summary>
        /// Predicate that is true when ctx.uniqueId equals the jobId field; a null ctx throws
        /// NullReferenceException.
        /// </summary>
        private bool IsJobMatch(Job ctx)
        {
            return ctx.uniqueId == jobId;
        }

        /// <summary>
        /// Wraps a SiteColumn in a FieldViewModel; as a static method it can be passed directly as
        /// a Select projection.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel CreateSiteColumnViewModel(SiteColumn sitecolumn)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel(sitecolumn));
        }

        /// <summary>
        /// Wraps a WebPart in a WebPartsViewModel for the same kind of projection.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.WebPartsViewModel CreateWebPartViewModel(WebPart webPart)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.WebPartsViewModel(webPart));
        }

        /// <summary>
        /// Wraps a SitePage in a SitePagesViewModel.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.SitePagesViewModel CreateSitePageViewModel(SitePage webPart)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.SitePagesViewModel(webPart));
        }

        /// <summary>
        /// Builds the same FieldViewModel type from a ListColumn, so site columns and list columns
        /// end up as one view model type.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel CreateListColumnViewModel(ListColumn listcolumn)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel(listcolumn));
        }

        /// <summary>
        /// Wraps an AllListTemplate in its view model.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.AllListTemplateViewModel CreateAllListTemplateViewModel(AllListTemplate alllistTemplate)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.AllListTemplateViewModel(alllistTemplate));
        }

        /// <summary>
        /// Wraps an AllSiteTemplate in its view model.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.AllSiteTemplateViewModel CreateAllSiteTemplateViewModel(AllSiteTemplate SiteTemplate)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.AllSiteTemplateViewModel(SiteTemplate));
        }

        /// <summary>
        /// Wraps a single DataModels.List in a ListViewModel; the fully qualified names keep the
        /// data model and view model types apart.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.ListViewModel CreateListViewModel(Pelvera.SPInsight.Core.Models.DataModels.List lists)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.ListViewModel(lists));
        }

        /// <summary>
        /// Wraps a DataModels.Web in a WebViewModel.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.WebViewModel CreateWebViewModel(Pelvera.SPInsight.Core.Models.DataModels.Web lists)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.WebViewModel(lists));
        }

        /// <summary>
        /// Wraps a SitePermission in its view model.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.SitePermissionViewModel CreateSitePermissionViewModel(SitePermission sitePermission)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.SitePermissionViewModel(sitePermission));
        }

        /// <summary>
        /// Wraps a Workflow in a WorkflowViewModel.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.WorkflowViewModel CreateWorkflowViewModel(Workflow workflow)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.WorkflowViewModel(workflow));
        }

        /// <summary>
        /// Wraps a SiteContentTypeReport in a ContentTypeReportViewModel.
        /// </summary>
        private static Pelvera.SPInsight.Core.Models.ViewModels.ContentTypeReportViewModel CreateContentTypeReportViewModel(SiteContentTypeReport sitecontentType)
        {
            return (new Pelvera.SPInsight.Core.Models.ViewModels.ContentTypeReportViewModel(sitecontentType));
        }

        /// <summary>
        /// Exact, case-sensitive comparison of the key with "Sites"; the int? value is not read, so
        /// an entry with a null count still matches.
        /// </summary>
        private static bool IsSitesCategory(KeyValuePair<string, int?> m)
        {
            return (m.Key == "Sites");
        }

        /// <summary>
        /// Applies the same key test as IsSitesCategory.
        /// </summary>
        private static bool IsSitesGroup(KeyValuePair<string, int?> m)
        {
            return (m.Key == "Sites");
        }

        /// <summary>
        /// Exact, case-sensitive match of the key against "Lists and Libraries"; the value is
        /// ignored.
        /// </summary>
        private static bool IsListsAndLibrariesCategory(KeyValuePair<string, int?> m)
        {
            return (m.Key == "Lists and Libraries");
        }

        /// <summary>
        /// Selector returning the item's Url, for use as a key or projection over
        /// CompareListViewModel items.
        /// </summary>
        private static string GetCompareUrl(CompareListViewModel m)
        {
            return m.Url;
        }

        /// <summary>
        /// Filter that keeps items whose IsSource flag is set.
        /// </summary>
        private static bool IsSourceList(CompareListViewModel m)
        {
            return m.IsSource;
        }

        /// <summary>
        /// Selector returning the item's Difference text.
        /// </summary>
        private static string GetCompareDifference(CompareListViewModel m)
        {
            return m.Difference;
        }

        /// <summary>
        /// Selector returning the item's JobId; like the other selectors, it throws on a null item.
        /// </summary>
        private static int GetCompareJobId(CompareListViewModel m)
        {
            return m.JobId;
        }

        /// <summary>
        /// Wraps a CompareListViewModel in the nested CompareResults.CompareListItemViewModel type.
        /// </summary>
        private static CompareResults.CompareListItemViewModel CreateCompareListItemViewModel(CompareListViewModel compareList)
        {
            return (new CompareResults.CompareListItemViewModel(compareList));
        }

        /// <summary>
        /// Forwards the text unchanged to indicator.Message; a null indicator throws
        /// NullReferenceException.
        /// </summary>
        private void ShowStatus(string statusText)
        {
            indicator.Message(statusText);
        }
    }
}
