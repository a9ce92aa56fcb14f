/*
 * Adds in-workbook navigation hyperlinks to the first worksheet of the Excel file at
 * excelFileName, based on the data stored for one job id. It reads that job's site collections and
 * lists through SharePointContext and totals some of their child collections. Those totals decide
 * which optional sheet links go into column B, starting at row 4, with each later link moving up
 * when an optional one is left out. A second set of links at fixed cells in columns D to G
 * follows. The Hyperlinks element is then attached if it is new, and the workbook is saved and
 * closed. The file has to exist before the call, because it is opened in place and not created.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Linq;
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System.Collections.Generic;
    using System.Data.Entity;
    using Pelvera.SPInsight.Core.Models;
    using System.Threading;
    using DocumentFormat.OpenXml.Office2010.Excel;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using DataModels = Pelvera.SPInsight.Core.Models.DataModels;

    public partial class XlsxFileExporter : IDisposable
    {
        /// <summary>
        /// jobId picks which stored site collections and lists are counted. The cancellation token
        /// is checked only once, before any work, so cancelling it while the method is running does
        /// not stop this call.
        /// </summary>
        public void WebApplicationHyperLinks(int? jobId = default(int?), CancellationToken cancellationToken = default(CancellationToken))
        {
            // Open the Excel Document in Edit Mode , Do cell Changes and Save and Close the Document

            using (SpreadsheetDocument document = SpreadsheetDocument.Open(excelFileName, true))
            {
                try
                {
                    // If cancellation is already requested, the whole body is skipped: no query
                    // runs, no link is added, and neither Save nor Close is called here. The using
                    // block still disposes the document.
                    if (!cancellationToken.IsCancellationRequested)
                    {
                        #region HyperLinks

                        // A new context is built from connectionString on each call and is used
                        // for both queries below.
                        SharePointContext db = new SharePointContext(connectionString);
                        //Populate data source for site collections on basis of jobid
                        List<SiteCollection> objWebApplication = db.SiteCollections.Where(m => m.JobId == jobId).ToList();
                        //Count for  Custom List templates,CustomWeb Templates and Site Solutions
                        int listtemplate = 0, webtemplate = 0, sitesolution = 0;
                        // Each total is summed over all of the job's site collections and only has
                        // to be above zero. For example, two site collections with 0 and 3 custom
                        // list templates give listtemplate 3, so the List Templates link is
                        // written.
                        foreach (SiteCollection objprop in objWebApplication)
                        {
                            listtemplate += objprop.CustomListTemplates.Count;
                            webtemplate += objprop.CustomWebTemplates.Count;
                            sitesolution += objprop.SiteSolutions.Count;
                        }


                        //Populate data source for Lists on basis of jobid
                        List<DataModels.List> objList = db.Lists.Where(m => m.JobId == jobId).ToList();
                        // Each counter is a total across every list for the job. A total of zero
                        // for event receivers, views, workflow associations, user custom actions
                        // or forms leaves that sheet's link out of column B.
                        int listcontenttype = 0, list_column = 0, list_EventRecievers = 0, list_Views = 0, list_WorkflowAssociation = 0, list_UserCustomAction = 0, list_Forms = 0;
                        foreach (DataModels.List objprop in objList)
                        {
                            listcontenttype += objprop.ListContentTypes.Count();
                            list_column += objprop.ListFields.Count();
                            list_EventRecievers += objprop.ListEventReceivers.Count();
                            list_Views += objprop.ListViews.Count();
                            list_WorkflowAssociation += objprop.ListWorkflowAssociations.Count();
                            list_UserCustomAction += objprop.ListUserCustomActions.Count();
                            list_Forms += objprop.ListForms.Count();

                        }
                        // Create hyperlink
                        var wsp = document.WorkbookPart.WorksheetParts.First();
                        // New links are added to the Hyperlinks element of the first worksheet,
                        // which is taken to be the summary sheet; it is created if it is missing.
                        var hyperlinks = wsp.Worksheet.GetFirstChild<Hyperlinks>() ?? new Hyperlinks();
                        // Row 4 is the first link row in column B. rowindex moves down by one only
                        // after a link is appended, so an optional sheet that is skipped leaves no
                        // blank row behind.
                        var rowindex = 4;

                        // Each link uses Location, a reference inside this workbook, so it needs
                        // no relationship or Id. A sheet name that contains spaces must be wrapped
                        // in single quotes, and the text inside the quotes has to equal the
                        // sheet's name exactly for the link to land.
                        Hyperlink l = new Hyperlink();
                        l.Reference = "B" + rowindex;
                        l.Location = "'Web Applications'!A1";
                        // Append places each new link after those already in the element, so links
                        // that were already present stay ahead of these.
                        hyperlinks.Append(l);
                        rowindex += 1;
                        Hyperlink l1 = new Hyperlink();
                        l1.Reference = "B" + rowindex;
                        l1.Location = "'Content Databases'!A1";
                        hyperlinks.Append(l1);
                        rowindex += 1;
                        Hyperlink l4 = new Hyperlink();
                        l4.Reference = "B" + rowindex;
                        l4.Location = "'Web Application Features'!A1";
                        hyperlinks.Append(l4);
                        rowindex += 1;
                        Hyperlink l5 = new Hyperlink();
                        l5.Reference = "B" + rowindex;
                        l5.Location = "'Site Collections'!A1";
                        hyperlinks.Append(l5);
                        rowindex += 1;

                        // Worked example: with no list templates, some web templates and no site
                        // solutions, Web Templates goes to B8 and the Sites link that follows
                        // lands on B9. With all three optional sheets present, Sites would land on
                        // B11.
                        if (listtemplate > 0)
                        {
                            Hyperlink l6 = new Hyperlink();
                            l6.Reference = "B" + rowindex;
                            l6.Location = "'List Templates'!A1";
                            hyperlinks.Append(l6);
                            rowindex += 1;
                        }
                        if (webtemplate > 0)
                        {
                            Hyperlink l7 = new Hyperlink();
                            l7.Reference = "B" + rowindex;
                            l7.Location = "'Web Templates'!A1";
                            hyperlinks.Append(l7);
                            rowindex += 1;
                        }
                        if (sitesolution > 0)
                        {
                            Hyperlink l8 = new Hyperlink();
                            l8.Reference = "B" + rowindex;
                            l8.Location = "'Site Solutions'!A1";
                            hyperlinks.Append(l8);
                            rowindex += 1;
                        }
                        // The next eight links are always written. With every optional
                        // site-collection sheet present they fill B11 to B18; with none present
                        // they fill B8 to B15.
                        Hyperlink l9 = new Hyperlink();
                        l9.Reference = "B" + rowindex;
                        l9.Location = "Sites!A1";
                        hyperlinks.Append(l9);
                        rowindex += 1;
                        Hyperlink l10 = new Hyperlink();
                        l10.Reference = "B" + rowindex;
                        l10.Location = "'Site Features'!A1";
                        hyperlinks.Append(l10);
                        rowindex += 1;
                        Hyperlink l11 = new Hyperlink();
                        l11.Reference = "B" + rowindex;
                        l11.Location = "'Site Columns'!A1";
                        hyperlinks.Append(l11);
                        rowindex += 1;
                        Hyperlink l12 = new Hyperlink();
                        l12.Reference = "B" + rowindex;
                        l12.Location = "Groups!A1";
                        hyperlinks.Append(l12);
                        rowindex += 1;
                        Hyperlink l13 = new Hyperlink();
                        l13.Reference = "B" + rowindex;
                        l13.Location = "'Site Content Types'!A1";
                        hyperlinks.Append(l13);
                        rowindex += 1;
                        Hyperlink l14 = new Hyperlink();
                        l14.Reference = "B" + rowindex;
                        l14.Location = "'List and Libraries'!A1";
                        hyperlinks.Append(l14);
                        rowindex += 1;
                        Hyperlink l15 = new Hyperlink();
                        l15.Reference = "B" + rowindex;
                        l15.Location = "'List Content Types'!A1";
                        hyperlinks.Append(l15);
                        rowindex += 1;
                        Hyperlink l16 = new Hyperlink();
                        l16.Reference = "B" + rowindex;
                        l16.Location = "'List Columns'!A1";
                        hyperlinks.Append(l16);
                        rowindex += 1;
                        // The five list-level links are added in this order, and only for nonzero
                        // totals. When every earlier optional sheet is present they start at B19,
                        // so all five together fill B19 to B23.
                        if (list_EventRecievers > 0)
                        {
                            Hyperlink l17 = new Hyperlink();
                            l17.Reference = "B" + rowindex;
                            l17.Location = "'List Event Recievers'!A1";
                            hyperlinks.Append(l17);
                            rowindex += 1;
                        }
                        if (list_Views > 0)
                        {
                            Hyperlink l18 = new Hyperlink();
                            l18.Reference = "B" + rowindex;
                            l18.Location = "'List Views'!A1";
                            hyperlinks.Append(l18);
                            rowindex += 1;
                        }
                        if (list_WorkflowAssociation > 0)
                        {
                            Hyperlink l19 = new Hyperlink();
                            l19.Reference = "B" + rowindex;
                            l19.Location = "'List Workflow Association'!A1";
                            hyperlinks.Append(l19);
                            rowindex += 1;
                        }
                        if (list_UserCustomAction > 0)
                        {
                            Hyperlink l20 = new Hyperlink();
                            l20.Reference = "B" + rowindex;
                            l20.Location = "'List User CustomerAction'!A1";
                            hyperlinks.Append(l20);
                            rowindex += 1;
                        }
                        if (list_Forms > 0)
                        {
                            Hyperlink l21 = new Hyperlink();
                            l21.Reference = "B" + rowindex;
                            l21.Location = "'List Forms'!A1";
                            hyperlinks.Append(l21);
                            rowindex += 1;
                        }

                        // Back To MainReport Page
                        rowindex = 4;
                        // This second set restarts at row 4 and ignores the totals. Its cells are
                        // always D4, E5 to E7, F8 to F13 and G14 to G17, whatever the column B
                        // rows turned out to be. For example, when no optional site-collection
                        // sheet exists, row 8 holds the Sites link in both B8 and F8.
                        Hyperlink l2 = new Hyperlink();
                        l2.Reference = "D" + rowindex;
                        l2.Location = "'Web Applications'!A1";
                        hyperlinks.Append(l2);
                        rowindex += 1;
                        Hyperlink l3 = new Hyperlink();
                        l3.Reference = "E" + rowindex;
                        l3.Location = "'Content Databases'!A1";
                        hyperlinks.Append(l3);
                        rowindex += 1;
                        Hyperlink l22 = new Hyperlink();
                        l22.Reference = "E" + rowindex;
                        l22.Location = "'Web Application Features'!A1";
                        hyperlinks.Append(l22);
                        rowindex += 1;
                        Hyperlink l23 = new Hyperlink();
                        l23.Reference = "E" + rowindex;
                        l23.Location = "'Site Collections'!A1";
                        hyperlinks.Append(l23);
                        rowindex += 1;
                        Hyperlink l24 = new Hyperlink();
                        l24.Reference = "F" + rowindex;
                        l24.Location = "Sites!A1";
                        hyperlinks.Append(l24);
                        rowindex += 1;
                        Hyperlink l25 = new Hyperlink();
                        l25.Reference = "F" + rowindex;
                        l25.Location = "'Site Features'!A1";
                        hyperlinks.Append(l25);
                        rowindex += 1;
                        Hyperlink l26 = new Hyperlink();
                        l26.Reference = "F" + rowindex;
                        l26.Location = "'Site Columns'!A1";
                        hyperlinks.Append(l26);
                        rowindex += 1;
                        Hyperlink l27 = new Hyperlink();
                        l27.Reference = "F" + rowindex;
                        l27.Location = "Groups!A1";
                        hyperlinks.Append(l27);
                        rowindex += 1;
                        Hyperlink l28 = new Hyperlink();
                        l28.Reference = "F" + rowindex;
                        l28.Location = "'Site Content Types'!A1";
                        hyperlinks.Append(l28);
                        rowindex += 1;
                        Hyperlink l29 = new Hyperlink();
                        l29.Reference = "F" + rowindex;
                        l29.Location = "'List and Libraries'!A1";
                        hyperlinks.Append(l29);
                        rowindex += 1;
                        Hyperlink l30 = new Hyperlink();
                        l30.Reference = "G" + rowindex;
                        l30.Location = "'List Content Types'!A1";
                        hyperlinks.Append(l30);
                        rowindex += 1;
                        Hyperlink l31 = new Hyperlink();
                        l31.Reference = "G" + rowindex;
                        l31.Location = "'List Columns'!A1";
                        hyperlinks.Append(l31);
                        rowindex += 1;
                        Hyperlink l32 = new Hyperlink();
                        l32.Reference = "G" + rowindex;
                        l32.Location = "'List Event Recievers'!A1";
                        hyperlinks.Append(l32);
                        rowindex += 1;
                        Hyperlink l33 = new Hyperlink();
                        l33.Reference = "G" + rowindex;
                        l33.Location = "'List Forms'!A1";
                        hyperlinks.Append(l33);
                        rowindex += 1;


                        #endregion HyperLinks

                        #region
                        // Append the hyperlinks to the worksheet.
                        if (hyperlinks.Parent == null)
                        {
                            // Only a Hyperlinks element created above has no parent. One taken
                            // from the sheet is already in the tree, and appending it a second
                            // time is not allowed by the SDK. Append places the new element as the
                            // worksheet's last child.
                            wsp.Worksheet.Append(hyperlinks);
                        }



                        //save and close the file
                        document.WorkbookPart.Workbook.Save();
                        // Workbook.Save writes the workbook part's root element, and Close then
                        // ends the package. The dispose at the end of the using block runs
                        // afterwards on a document that is already closed.
                        document.Close();


                        #endregion
                    }
                }
                catch (Exception)
                {
                    // A bare throw keeps the original exception and stack trace. Leaving the try
                    // this way still runs the using block, so the file is released before the
                    // exception reaches the caller.
                    throw;
                }
            }
        }
    }
}
