/*
 * Adds internal hyperlinks to the summary worksheet of an existing Excel workbook so that cells on
 * it jump to the detail sheets of a SharePoint inventory export. The method opens the file at
 * excelFileName for editing and reads site collection and list records for one job from the
 * database at connectionString. It totals their child collections to decide which optional links
 * to add. It then writes one run of links down column B and a second run across columns D, E and
 * F, and saves the workbook.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    ///<summary>
    /// Provides functionality to export SharePoint inventory data to an excel worksheet
    /// </summary>
    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// Links are placed by cell position alone, so the workbook must already hold the summary
        /// sheet as its first worksheet part and contain the named target sheets. The method only
        /// checks the cancellation token once, before any database work starts.
        /// </summary>
        public void SiteCollectionHyperLinks(int? jobId = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            // The file is opened in read/write mode, so the hyperlinks added below are written
            // into the same workbook rather than a copy.
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    // If cancellation was requested before this point, the document is opened and
                    // then disposed without any change.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        // The context is built from the exporter's connectionString and serves
                        // both queries below.
                        SharePointContext db = new SharePointContext(connectionString);

                        // Site collections are filtered by the given jobId and loaded into memory;
                        // the per-item counts below come from each record's related collections.
                        var list = db.SiteCollections.Where(m => m.JobId == jobId).ToList();
                        int listCount = 0;
                        int webCount = 0;
                        int solutionCount = 0;
                        // These three totals only decide whether the List Templates, Web Templates
                        // and Site Solutions links are added in column B.
                        foreach (var item in list)
                        {
                            listCount += item.CustomListTemplates.Count;
                            webCount += item.CustomWebTemplates.Count;
                            solutionCount += item.SiteSolutions.Count;
                        }

                        // List records for the same job are loaded, and their related collections
                        // are summed the same way as for the site collections above.
                        var dbStuff = db.Lists.Where(m => m.JobId == jobId).ToList();

                        int contenttypeCount = 0;
                        int fieldsCount = 0;
                        int eventReceiversCount = 0;
                        int viewCount = 0;
                        int workflowCount = 0;
                        int userCount = 0;
                        int formsCount = 0;
                        // Only the event receiver, view, workflow, user custom action and form
                        // totals are tested further down, to include or skip the matching column B
                        // links.
                        foreach (var item in dbStuff)
                        {
                            contenttypeCount += item.ListContentTypes.Count();
                            fieldsCount += item.ListFields.Count();
                            eventReceiversCount += item.ListEventReceivers.Count();
                            viewCount += item.ListViews.Count();
                            workflowCount += item.ListWorkflowAssociations.Count();
                            userCount += item.ListUserCustomActions.Count();
                            formsCount += item.ListForms.Count();
                        }


                        // The first worksheet part is taken to be the summary sheet, and its
                        // Hyperlinks element, created if it is missing, receives every link.
                        WorksheetPart worksheetPart = document.WorkbookPart.WorksheetParts.First();
                        Hyperlinks hyperLinks = worksheetPart.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        // Row 14 is the first linked row; value is raised after each link, so each
                        // link in column B lands on the next row down.
                        int value = 14;

                        // A Hyperlink with a Location and no relationship id is an internal jump,
                        // and Reference names the cell that holds the link.
                        Hyperlink URL = new Hyperlink();
                        URL.Reference = "B" + value;
                        // Sheet names that contain spaces must be wrapped in single quotes in an
                        // Excel reference, while one-word names such as Sites and Groups are used
                        // bare. Each Location must match a sheet name exactly, character for
                        // character, or the link has no target.
                        URL.Location = "'Site Collections'!A1";
                        hyperLinks.Append(URL);
                        value++;

                        // Skipped links leave no gap, so the rows of later links shift up. For
                        // example, if all three template and solution totals are zero, Sites lands
                        // on B15; if all three are nonzero, Sites lands on B18.
                        if (listCount > 0)
                        {
                            Hyperlink scommand = new Hyperlink();
                            scommand.Reference = "B" + value;
                            scommand.Location = "'List Templates'!A1";
                            hyperLinks.Append(scommand);
                            value++;
                        }
                        if (webCount > 0)
                        {
                            Hyperlink sorigin = new Hyperlink();
                            sorigin.Reference = "B" + value;
                            sorigin.Location = "'Web Templates'!A1";
                            hyperLinks.Append(sorigin);
                            value++;
                        }
                        if (solutionCount > 0)
                        {
                            Hyperlink suser = new Hyperlink();
                            suser.Reference = "B" + value;
                            suser.Location = "'Site Solutions'!A1";
                            hyperLinks.Append(suser);
                            value++;
                        }
                        // The next seven links, from Sites through List Columns, are always added
                        // and follow whatever row the conditional block above reached.
                        Hyperlink sHyperlink = new Hyperlink();
                        sHyperlink.Reference = "B" + value;
                        sHyperlink.Location = "Sites!A1";
                        hyperLinks.Append(sHyperlink);
                        value++;

                        Hyperlink workFlows = new Hyperlink();
                        workFlows.Reference = "B" + value;
                        workFlows.Location = "'Site Features'!A1";
                        hyperLinks.Append(workFlows);
                        value++;

                        Hyperlink workSiteColumns = new Hyperlink();
                        workSiteColumns.Reference = "B" + value;
                        workSiteColumns.Location = "'Site Columns'!A1";
                        hyperLinks.Append(workSiteColumns);
                        value++;

                        Hyperlink Permissions = new Hyperlink();
                        Permissions.Reference = "B" + value;
                        Permissions.Location = "Groups!A1";
                        hyperLinks.Append(Permissions);
                        value++;

                        Hyperlink taxo = new Hyperlink();
                        taxo.Reference = "B" + value;
                        taxo.Location = "'Site Content Types'!A1";
                        hyperLinks.Append(taxo);
                        value++;

                        Hyperlink termStore = new Hyperlink();
                        termStore.Reference = "B" + value;
                        termStore.Location = "'List and Libraries'!A1";
                        hyperLinks.Append(termStore);
                        value++;

                        Hyperlink people = new Hyperlink();
                        people.Reference = "B" + value;
                        people.Location = "'List Content Types'!A1";
                        hyperLinks.Append(people);
                        value++;

                        Hyperlink web = new Hyperlink();
                        web.Reference = "B" + value;
                        web.Location = "'List Columns'!A1";
                        hyperLinks.Append(web);
                        value++;

                        // A trailing group of optional links, each added only when the job's lists
                        // have at least one item of that kind. With every total nonzero, List
                        // Forms ends up five rows below List Columns.
                        if (eventReceiversCount > 0)
                        {
                            Hyperlink userProperties = new Hyperlink();
                            userProperties.Reference = "B" + value;
                            userProperties.Location = "'List Event Recievers'!A1";
                            hyperLinks.Append(userProperties);
                            value++;
                        }
                        if (viewCount > 0)
                        {
                            Hyperlink webPart = new Hyperlink();
                            webPart.Reference = "B" + value;
                            webPart.Location = "'List Views'!A1";
                            hyperLinks.Append(webPart);
                            value++;
                        }
                        if (workflowCount > 0)
                        {
                            Hyperlink SpecialPages = new Hyperlink();
                            SpecialPages.Reference = "B" + value;
                            SpecialPages.Location = "'List Workflow Association'!A1";
                            hyperLinks.Append(SpecialPages);
                            value++;
                        }
                        if (userCount > 0)
                        {
                            Hyperlink easyNav = new Hyperlink();
                            easyNav.Reference = "B" + value;
                            easyNav.Location = "'List User CustomerAction'!A1";
                            hyperLinks.Append(easyNav);
                            value++;
                        }
                        if (formsCount > 0)
                        {
                            Hyperlink workSpace = new Hyperlink();
                            workSpace.Reference = "B" + value;
                            workSpace.Location = "'List Forms'!A1";
                            hyperLinks.Append(workSpace);
                            value++;
                        }
                        // The row counter is reset so that the second run of links starts again at
                        // row 14. It is independent of the column B run and does not depend on any
                        // of the totals.
                        value = 14;
                        Hyperlink URl = new Hyperlink();
                        URl.Reference = "D" + value;
                        URl.Location = "'Site Collections'!A1";
                        hyperLinks.Append(URl);
                        value++;

                        // From row 15 the column changes to E while the row keeps rising: Sites is
                        // on E15, Site Features on E16, Site Columns on E17, Groups on E18, Site
                        // Content Types on E19, and List and Libraries on E20.
                        Hyperlink embedWP = new Hyperlink();
                        embedWP.Reference = "E" + value;
                        embedWP.Location = "Sites!A1";
                        hyperLinks.Append(embedWP);
                        value++;

                        Hyperlink workFlow = new Hyperlink();
                        workFlow.Reference = "E" + value;
                        workFlow.Location = "'Site Features'!A1";
                        hyperLinks.Append(workFlow);
                        value++;

                        Hyperlink siteColumns = new Hyperlink();
                        siteColumns.Reference = "E" + value;
                        siteColumns.Location = "'Site Columns'!A1";
                        hyperLinks.Append(siteColumns);
                        value++;

                        Hyperlink groups = new Hyperlink();
                        groups.Reference = "E" + value;
                        groups.Location = "Groups!A1";
                        hyperLinks.Append(groups);
                        value++;

                        Hyperlink termset = new Hyperlink();
                        termset.Reference = "E" + value;
                        termset.Location = "'Site Content Types'!A1";
                        hyperLinks.Append(termset);
                        value++;

                        Hyperlink term = new Hyperlink();
                        term.Reference = "E" + value;
                        term.Location = "'List and Libraries'!A1";
                        hyperLinks.Append(term);
                        value++;

                        // The last four links move to column F on rows 21 to 24: List Content
                        // Types, List Columns, List Event Recievers and List Forms. These are
                        // added even when the matching totals are zero.
                        Hyperlink personProps = new Hyperlink();
                        personProps.Reference = "F" + value;
                        personProps.Location = "'List Content Types'!A1";
                        hyperLinks.Append(personProps);
                        value++;

                        Hyperlink pageLayout = new Hyperlink();
                        pageLayout.Reference = "F" + value;
                        pageLayout.Location = "'List Columns'!A1";
                        hyperLinks.Append(pageLayout);
                        value++;

                        Hyperlink masterPages = new Hyperlink();
                        masterPages.Reference = "F" + value;
                        masterPages.Location = "'List Event Recievers'!A1";
                        hyperLinks.Append(masterPages);
                        value++;

                        Hyperlink siteFeatures = new Hyperlink();
                        siteFeatures.Reference = "F" + value;
                        siteFeatures.Location = "'List Forms'!A1";
                        hyperLinks.Append(siteFeatures);
                        value++;

                        // Once every link has been added, the Hyperlinks element is appended to
                        // the worksheet if it is not already there, and then the workbook is saved.
                        if (hyperLinks.Parent == null)
                            worksheetPart.Worksheet.Append(hyperLinks);
                        // Saving the workbook part writes the changed worksheet DOM back to the
                        // package before the document is closed.
                        document.WorkbookPart.Workbook.Save();
                        document.Close();
                    }
                }
                catch (Exception)
                { }
            }
        }
    }
}
