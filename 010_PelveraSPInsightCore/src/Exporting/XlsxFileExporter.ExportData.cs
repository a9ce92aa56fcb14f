/*
 * Writes an inventory summary for one job into a new Excel workbook with a single sheet named
 * Summary, using the Open XML SDK. ExportData loads the job's records through SharePointContext
 * and totals their child collections across web applications, site collections, webs and lists.
 * The selected tree node type then decides which labels, counts and info fields are shown. The
 * sheet gets an Info block from row 4, a table copied from the data reader from row 15 for the
 * Farm node, and last a label and count block. The counter variable carries the next free row
 * between these stages, so they must run in this order.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxFileExporter : IDisposable
    {
        #region Protected Methods

        /// <summary>
        /// Builds the workbook at excelFileName. selectedtreeNode is an SPTreeNodeType value cast
        /// to int and chooses the rows that are shown. jobId filters every table query. dataReader
        /// is read only when the node is Farm, and records it has already consumed are not written.
        /// progress receives status text. token ends the work early: the method returns before the
        /// explicit Save and Close, and the using block then disposes the document. Any exception
        /// closes the document and propagates to the caller.
        /// </summary>
        protected async Task ExportData(int selectedtreeNode, int? jobId, DbDataReader dataReader, Action<string> progress, CancellationToken token)
        {
            //Create and Open Excel File for export
            using (var spreadSheetDocument = SpreadsheetDocument.Create(this.excelFileName, SpreadsheetDocumentType.Workbook))
            {
                // Any exception from here on is caught below. The document is closed and the
                // exception is rethrown to the caller.
                try
                {
                    // A null progress callback throws here, inside the try, so it takes the same
                    // close-and-rethrow path as any later error.
                    progress("Created Excel Document....Done\n");

                    if (token.IsCancellationRequested)
                    {
                        // Cancellation is checked once before any database work. Returning here
                        // leaves the using block before any workbook part has been added to the
                        // package.
                        return;
                    }

                    //Access the task
                    var context = new SharePointContext(this.connectionString);
                    var JobList = context.Jobs.ToList();
                    // All jobs are loaded into memory and searched with List.Find, which returns
                    // null when no JobId equals jobId. taskNode is dereferenced on the next lines
                    // without a check, so jobId has to name an existing job.
                    Job taskNode = JobList.Find(m => m.JobId == jobId);
                    var taskSettings = TaskSettings.CreateInstance(taskNode.JobName.ToString(), taskNode.JobType.ToString());
                    // TaskSettings and TaskHistoryBase are both built from the job's name and type
                    // strings. SourceSite from the settings supplies the URL, user and server
                    // version for the Info block, and ReadDate supplies the value shown as
                    // Inventory Time.
                    var taskHistory = new TaskHistoryBase(taskNode.JobName.ToString(), taskNode.JobType.ToString());
                    //Retrieve values from DB
                    var date = taskHistory.ReadDate(taskNode.JobName.ToString(), taskNode.JobType.ToString());
                    // FirstOrDefault gives null when the job has no farm row. Every case that
                    // reads farm's collections (Farm, Feature Definitions, Servers, Services, Farm
                    // Solutions), and the Farm Info field, needs that row to exist.
                    var farm = context.Farms.Where(m => m.JobId == jobId).FirstOrDefault();
                    var webAppCount = context.WebApplications.Where(m => m.JobId == jobId).ToList();
                    // Content databases and web application features are summed across every web
                    // application of the job. For example, two web applications with 3 and 1
                    // content databases give contentDBCount 4. These two totals are declared int?,
                    // but they start at 0 and only ever have int counts added, so they stay
                    // non-null.
                    int webApplicationsCount = webAppCount.Count();
                    int? contentDBCount = 0, webAppFeatureCount = 0;
                    foreach (var webApplication in webAppCount)
                    {
                        contentDBCount = contentDBCount + webApplication.ContentDBs.Count;
                        webAppFeatureCount = webAppFeatureCount + webApplication.Features.Count;

                    }

                    var siteCollectionCount = context.SiteCollections.Where(m => m.JobId == jobId).ToList();
                    int siteCollectionsCount = siteCollectionCount.Count();
                    int listTemplateCount = 0, webTemplateCount = 0, siteSolutionCount = 0;
                    // siteCollectionCount holds the list itself, and its Count is the number of
                    // site collections. The loop sums custom list templates, custom web templates
                    // and site solutions over all of them. Each of these three sums decides below
                    // whether its row appears at all in the multi-level layouts.
                    foreach (var siteCollection in siteCollectionCount)
                    {
                        listTemplateCount = listTemplateCount + siteCollection.CustomListTemplates.Count;
                        webTemplateCount = webTemplateCount + siteCollection.CustomWebTemplates.Count;
                        siteSolutionCount = siteSolutionCount + siteCollection.SiteSolutions.Count;


                    }
                    var webCount = context.Webs.Where(m => m.JobId == jobId).ToList();
                    int webFeatureCount = 0, webFieldCount = 0, webGroupCount = 0, webContentTypeCount = 0, listCount = 0;
                    // Per-web sums of features, fields, groups and content types over every Web
                    // row of the job. The "Sites" row later uses the number of Web rows,
                    // webCount.Count(), rather than any of these sums.
                    foreach (var web in webCount)
                    {
                        webFeatureCount = webFeatureCount + web.WebFeatures.Count;
                        webFieldCount = webFieldCount + web.WebFields.Count;
                        webGroupCount = webGroupCount + web.WebGroups.Count;
                        webContentTypeCount = webContentTypeCount + web.WebContentTypes.Count;
                        listCount = listCount + web.Lists.Count();

                    }
                    var listsCount = context.Lists.Where(m => m.JobId == jobId).ToList();
                    int listcontentTypeCount = 0, listFieldCount = 0, listReceiverCount = 0, listViewCount = 0, listWorkflowCount = 0, listUserCustomerAction = 0, listFormCount = 0;

                    // Per-list sums over every List row of the job. Receivers, views, workflow
                    // associations, user custom actions and forms each get a row in the
                    // multi-level layouts only when their total is above zero. List content types
                    // and list fields always get a row.
                    foreach (var list in listsCount)
                    {
                        listcontentTypeCount = listcontentTypeCount + list.ListContentTypes.Count();
                        listFieldCount = listFieldCount + list.ListFields.Count();
                        listReceiverCount = listReceiverCount + list.ListEventReceivers.Count();
                        listViewCount = listViewCount + list.ListViews.Count();
                        listWorkflowCount = listWorkflowCount + list.ListWorkflowAssociations.Count();
                        listUserCustomerAction = listUserCustomerAction + list.ListUserCustomActions.Count();
                        listFormCount = listFormCount + list.ListForms.Count();
                    }

                    // columns and data are parallel lists. columns[j] is an Info label and data[j]
                    // its value, and they are joined by index into dataReports below. Every case
                    // adds "Url" first. The label style check and the B4 hyperlink both depend on
                    // that.
                    var columns = new List<string>();
                    var data = new List<string>();
                    progress("Creating Farm sheet and adding data...Done\n");

                    // item and itemcount are parallel lists for the label and count block. Every
                    // label added to item has its count added to itemcount at the same position,
                    // under the same condition. "Statistics" always comes first, with a
                    // placeholder count of 0 that is never shown. Adding a label without its
                    // count, or the reverse, shifts every later pairing.
                    List<string> item = new List<string>();
                    List<int?> itemcount = new List<int?>();

                    //Get initial values for creating and populating summary sheet
                    switch (selectedtreeNode)
                    {
                        // Farm shows every level: farm collections, web application totals, site
                        // collection totals, web totals and list totals, with the optional rows
                        // present only for non-zero sums. For example, if listTemplateCount is 0
                        // and webTemplateCount is 2, "Web Templates" follows "Site Collections"
                        // directly, and its count 2 lands at the same position in itemcount. Its
                        // Info block has six fields, one more than every other case: the farm
                        // name.
                        case (int)SPTreeNodeType.Farm:
                            {
                                item.Add("Statistics");
                                item.Add("Feature Definitions");
                                item.Add("Servers");
                                item.Add("Services");
                                item.Add("Farm Solutions");
                                item.Add("Web Applications");
                                item.Add("Content Databases");
                                item.Add("Web Application Features");
                                item.Add("Site Collections");
                                if (listTemplateCount > 0)
                                {
                                    item.Add("List Templates");
                                }
                                if (webTemplateCount > 0)
                                {
                                    item.Add("Web Templates");
                                }
                                if (siteSolutionCount > 0)
                                {
                                    item.Add("Site Solutions");
                                }
                                item.Add("Sites");
                                item.Add("Site Features");
                                item.Add("Site Columns");
                                item.Add("Groups");
                                item.Add("Site Content Types");
                                item.Add("Lists and Libraries");
                                item.Add("List Content Types");
                                item.Add("List Columns");
                                if (listReceiverCount > 0)
                                {
                                    item.Add("List Event Recievers");
                                }
                                if (listViewCount > 0)
                                {
                                    item.Add("List Views");
                                }
                                if (listWorkflowCount > 0)
                                {
                                    item.Add("List Workflow Association");
                                }
                                if (listUserCustomerAction > 0)
                                {
                                    item.Add("List User CustomerAction");
                                }
                                if (listFormCount > 0)
                                {
                                    item.Add("List Forms");
                                }
                                // The counts below repeat the label order above exactly, including
                                // the three site collection checks and the five list checks. Any
                                // reordering or new row here must be mirrored in the labels, or
                                // counts end up under the wrong label.
                                itemcount.Add(0);
                                itemcount.Add(farm.FeatureDefinitions.Count());
                                itemcount.Add(farm.Servers.Count());
                                itemcount.Add(farm.Services.Count());
                                itemcount.Add(farm.FarmSolutions.Count());
                                itemcount.Add(webApplicationsCount);
                                itemcount.Add(contentDBCount);
                                itemcount.Add(webAppFeatureCount);
                                itemcount.Add(siteCollectionsCount);
                                if (listTemplateCount > 0)
                                {
                                    itemcount.Add(listTemplateCount);
                                }
                                if (webTemplateCount > 0)
                                {
                                    itemcount.Add(webTemplateCount);
                                }
                                if (siteSolutionCount > 0)
                                {
                                    itemcount.Add(siteSolutionCount);
                                }
                                // The "Sites" count is the number of Web rows for the job, and
                                // "Lists and Libraries" below is the number of List rows, not a
                                // sum over webs.
                                itemcount.Add(webCount.Count());
                                itemcount.Add(webFeatureCount);
                                itemcount.Add(webFieldCount);
                                itemcount.Add(webGroupCount);
                                itemcount.Add(webContentTypeCount);
                                itemcount.Add(listsCount.Count);
                                itemcount.Add(listcontentTypeCount);
                                itemcount.Add(listFieldCount);
                                if (listReceiverCount > 0)
                                {
                                    itemcount.Add(listReceiverCount);
                                }
                                if (listViewCount > 0)
                                {
                                    itemcount.Add(listViewCount);
                                }
                                if (listWorkflowCount > 0)
                                {
                                    itemcount.Add(listWorkflowCount);
                                }
                                if (listUserCustomerAction > 0)
                                {
                                    itemcount.Add(listUserCustomerAction);
                                }
                                if (listFormCount > 0)
                                {
                                    itemcount.Add(listFormCount);
                                }

                                // The Info labels for Farm place "Farm Name" second, so the Farm
                                // Info block fills rows 4 to 9, while the five-field blocks of the
                                // other cases fill rows 4 to 8.
                                columns.Add("Url");
                                columns.Add("Farm Name");
                                columns.Add("Inventory User");
                                columns.Add("Inventory Time");
                                columns.Add("Inventory Tool Version");
                                columns.Add("Version");
                                data.Add(taskSettings.SourceSite.URL);
                                data.Add(farm.Name);
                                data.Add(taskSettings.SourceSite.DomainUserName);
                                // Inventory Time is the text form of whatever ReadDate returned.
                                // Inventory Tool Version is the fixed text "1.0.0" in every case.
                                data.Add(date.ToString());
                                data.Add("1.0.0");
                                data.Add(taskSettings.SourceSite.ServerVersion);
                                break;
                            }
                        // Each single farm-collection case shows Statistics plus one row counted
                        // from the farm record, along with the common five-field Info block (no
                        // farm name). These cases also need farm to be non-null.
                        case (int)SPTreeNodeType.FeatureDefinitions:

                            item.Add("Statistics");
                            item.Add("Feature Definitions");
                            itemcount.Add(0);
                            itemcount.Add(farm.FeatureDefinitions.Count());
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Same shape as the Feature Definitions case, with the count taken from
                        // the farm's Servers collection.
                        case (int)SPTreeNodeType.Servers:

                            item.Add("Statistics");
                            item.Add("Servers");
                            itemcount.Add(0);
                            itemcount.Add(farm.Servers.Count());
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Same shape again, counting the farm's Services collection.
                        case (int)SPTreeNodeType.Services:

                            item.Add("Statistics");
                            item.Add("Services");
                            itemcount.Add(0);
                            itemcount.Add(farm.Services.Count());
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Same shape, counting the farm's FarmSolutions collection.
                        case (int)SPTreeNodeType.FarmSolutions:

                            item.Add("Statistics");
                            item.Add("Farm Solutions");
                            itemcount.Add(0);
                            itemcount.Add(farm.FarmSolutions.Count());
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Web application scope drops the four farm collection rows and starts at
                        // "Web Applications". It keeps the same optional site collection and list
                        // rows as the Farm case, under the same non-zero conditions.
                        case (int)SPTreeNodeType.WebApplications:

                            item.Add("Statistics");
                            item.Add("Web Applications");
                            item.Add("Content Databases");
                            item.Add("Web Application Features");
                            item.Add("Site Collections");
                            if (listTemplateCount > 0)
                            {
                                item.Add("List Templates");
                            }
                            if (webTemplateCount > 0)
                            {
                                item.Add("Web Templates");
                            }
                            if (siteSolutionCount > 0)
                            {
                                item.Add("Site Solutions");
                            }
                            item.Add("Sites");
                            item.Add("Site Features");
                            item.Add("Site Columns");
                            item.Add("Groups");
                            item.Add("Site Content Types");
                            item.Add("Lists and Libraries");
                            item.Add("List Content Types");
                            item.Add("List Columns");
                            if (listReceiverCount > 0)
                            {
                                item.Add("List Event Recievers");
                            }
                            if (listViewCount > 0)
                            {
                                item.Add("List Views");
                            }
                            if (listWorkflowCount > 0)
                            {
                                item.Add("List Workflow Association");
                            }
                            if (listUserCustomerAction > 0)
                            {
                                item.Add("List User CustomerAction");
                            }
                            if (listFormCount > 0)
                            {
                                item.Add("List Forms");
                            }
                            // Counts mirror the labels above in order, starting with the unused
                            // Statistics placeholder, then the job-wide web application totals.
                            itemcount.Add(0);
                            itemcount.Add(webApplicationsCount);
                            itemcount.Add(contentDBCount);
                            itemcount.Add(webAppFeatureCount);
                            itemcount.Add(siteCollectionCount.Count());
                            if (listTemplateCount > 0)
                            {
                                itemcount.Add(listTemplateCount);
                            }
                            if (webTemplateCount > 0)
                            {
                                itemcount.Add(webTemplateCount);
                            }
                            if (siteSolutionCount > 0)
                            {
                                itemcount.Add(siteSolutionCount);
                            }
                            itemcount.Add(webCount.Count());
                            itemcount.Add(webFeatureCount);
                            itemcount.Add(webFieldCount);
                            itemcount.Add(webGroupCount);
                            itemcount.Add(webContentTypeCount);
                            itemcount.Add(listsCount.Count());
                            itemcount.Add(listcontentTypeCount);
                            itemcount.Add(listFieldCount);
                            if (listReceiverCount > 0)
                            {
                                itemcount.Add(listReceiverCount);
                            }
                            if (listViewCount > 0)
                            {
                                itemcount.Add(listViewCount);
                            }
                            if (listWorkflowCount > 0)
                            {
                                itemcount.Add(listWorkflowCount);
                            }
                            if (listUserCustomerAction > 0)
                            {
                                itemcount.Add(listUserCustomerAction);
                            }
                            if (listFormCount > 0)
                            {
                                itemcount.Add(listFormCount);
                            }
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // The content database and web application feature cases each show a
                        // single job-wide total from the web application loop. The value is not
                        // split per web application.
                        case (int)SPTreeNodeType.ContentDatabases:

                            item.Add("Statistics");
                            item.Add("Content Databases");

                            itemcount.Add(0);
                            itemcount.Add(contentDBCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        case (int)SPTreeNodeType.WebAppFeatures:

                            item.Add("Statistics");
                            item.Add("Web Application Features");

                            itemcount.Add(0);
                            itemcount.Add(webAppFeatureCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Here the "Web Templates" row is written even when webTemplateCount is 0.
                        // The multi-level layouts leave the row out in that case.
                        case (int)SPTreeNodeType.WebTemplate:

                            item.Add("Statistics");
                            item.Add("Web Templates");

                            itemcount.Add(0);
                            itemcount.Add(webTemplateCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Site collection scope starts at "Site Collections". It keeps the
                        // optional template and solution rows and the web and list rows, under the
                        // same non-zero rules as the wider scopes.
                        case (int)SPTreeNodeType.SiteCollections:

                            item.Add("Statistics");
                            item.Add("Site Collections");
                            if (listTemplateCount > 0)
                            {
                                item.Add("List Templates");
                            }
                            if (webTemplateCount > 0)
                            {
                                item.Add("Web Templates");
                            }
                            if (siteSolutionCount > 0)
                            {
                                item.Add("Site Solutions");
                            }
                            item.Add("Sites");
                            item.Add("Site Features");
                            item.Add("Site Columns");
                            item.Add("Groups");
                            item.Add("Site Content Types");
                            item.Add("Lists and Libraries");
                            item.Add("List Content Types");
                            item.Add("List Columns");
                            if (listReceiverCount > 0)
                            {
                                item.Add("List Event Recievers");
                            }
                            if (listViewCount > 0)
                            {
                                item.Add("List Views");
                            }
                            if (listWorkflowCount > 0)
                            {
                                item.Add("List Workflow Association");
                            }
                            if (listUserCustomerAction > 0)
                            {
                                item.Add("List User CustomerAction");
                            }
                            if (listFormCount > 0)
                            {
                                item.Add("List Forms");
                            }
                            // The count sequence follows the label sequence above one to one. The
                            // site collection total here is the Count() of the same list that gave
                            // siteCollectionsCount.
                            itemcount.Add(0);
                            itemcount.Add(siteCollectionCount.Count());
                            if (listTemplateCount > 0)
                            {
                                itemcount.Add(listTemplateCount);
                            }
                            if (webTemplateCount > 0)
                            {
                                itemcount.Add(webTemplateCount);
                            }
                            if (siteSolutionCount > 0)
                            {
                                itemcount.Add(siteSolutionCount);
                            }
                            itemcount.Add(webCount.Count());
                            itemcount.Add(webFeatureCount);
                            itemcount.Add(webFieldCount);
                            itemcount.Add(webGroupCount);
                            itemcount.Add(webContentTypeCount);
                            itemcount.Add(listsCount.Count());
                            itemcount.Add(listcontentTypeCount);
                            itemcount.Add(listFieldCount);
                            if (listReceiverCount > 0)
                            {
                                itemcount.Add(listReceiverCount);
                            }
                            if (listViewCount > 0)
                            {
                                itemcount.Add(listViewCount);
                            }
                            if (listWorkflowCount > 0)
                            {
                                itemcount.Add(listWorkflowCount);
                            }
                            if (listUserCustomerAction > 0)
                            {
                                itemcount.Add(listUserCustomerAction);
                            }
                            if (listFormCount > 0)
                            {
                                itemcount.Add(listFormCount);
                            }
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Webs and Site share one layout: the web rows followed by the list rows,
                        // again with the five optional list rows only when non-zero.
                        case (int)SPTreeNodeType.Webs:
                        case (int)SPTreeNodeType.Site:

                            item.Add("Statistics");
                            item.Add("Sites");
                            item.Add("Site Features");
                            item.Add("Site Columns");
                            item.Add("Groups");
                            item.Add("Site Content Types");
                            item.Add("Lists and Libraries");
                            item.Add("List Content Types");
                            item.Add("List Columns");
                            if (listReceiverCount > 0)
                            {
                                item.Add("List Event Recievers");
                            }
                            if (listViewCount > 0)
                            {
                                item.Add("List Views");
                            }
                            if (listWorkflowCount > 0)
                            {
                                item.Add("List Workflow Association");
                            }
                            if (listUserCustomerAction > 0)
                            {
                                item.Add("List User CustomerAction");
                            }
                            if (listFormCount > 0)
                            {
                                item.Add("List Forms");
                            }
                            // Counts for the shared Webs and Site layout, in the same order as the
                            // labels just above.
                            itemcount.Add(0);
                            itemcount.Add(webCount.Count());
                            itemcount.Add(webFeatureCount);
                            itemcount.Add(webFieldCount);
                            itemcount.Add(webGroupCount);
                            itemcount.Add(webContentTypeCount);
                            itemcount.Add(listsCount.Count());
                            itemcount.Add(listcontentTypeCount);
                            itemcount.Add(listFieldCount);
                            if (listReceiverCount > 0)
                            {
                                itemcount.Add(listReceiverCount);
                            }
                            if (listViewCount > 0)
                            {
                                itemcount.Add(listViewCount);
                            }
                            if (listWorkflowCount > 0)
                            {
                                itemcount.Add(listWorkflowCount);
                            }
                            if (listUserCustomerAction > 0)
                            {
                                itemcount.Add(listUserCustomerAction);
                            }
                            if (listFormCount > 0)
                            {
                                itemcount.Add(listFormCount);
                            }
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Each single-row web case shows one job-wide total from the web loop,
                        // such as the summed web features here.
                        case (int)SPTreeNodeType.SiteFeatures:

                            item.Add("Statistics");
                            item.Add("Site Features");

                            itemcount.Add(0);
                            itemcount.Add(webFeatureCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Job-wide sum of web fields, shown under the label "Site Columns".
                        case (int)SPTreeNodeType.SiteColumns:

                            item.Add("Statistics");
                            item.Add("Site Columns");

                            itemcount.Add(0);
                            itemcount.Add(webFieldCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Job-wide sum of web groups.
                        case (int)SPTreeNodeType.Groups:

                            item.Add("Statistics");
                            item.Add("Groups");
                            itemcount.Add(0);
                            itemcount.Add(webGroupCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Job-wide sum of web content types.
                        case (int)SPTreeNodeType.SiteContentTypes:

                            item.Add("Statistics");
                            item.Add("Site Content Types");

                            itemcount.Add(0);
                            itemcount.Add(webContentTypeCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // List scope shows the list rows only. The first count is the number of
                        // List rows for the job, followed by the per-list sums.
                        case (int)SPTreeNodeType.Lists:

                            item.Add("Statistics");
                            item.Add("Lists and Libraries");
                            item.Add("List Content Types");
                            item.Add("List Columns");
                            if (listReceiverCount > 0)
                            {
                                item.Add("List Event Recievers");
                            }
                            if (listViewCount > 0)
                            {
                                item.Add("List Views");
                            }
                            if (listWorkflowCount > 0)
                            {
                                item.Add("List Workflow Association");
                            }
                            if (listUserCustomerAction > 0)
                            {
                                item.Add("List User CustomerAction");
                            }
                            if (listFormCount > 0)
                            {
                                item.Add("List Forms");
                            }
                            itemcount.Add(0);
                            itemcount.Add(listsCount.Count());
                            itemcount.Add(listcontentTypeCount);
                            itemcount.Add(listFieldCount);
                            if (listReceiverCount > 0)
                            {
                                itemcount.Add(listReceiverCount);
                            }
                            if (listViewCount > 0)
                            {
                                itemcount.Add(listViewCount);
                            }
                            if (listWorkflowCount > 0)
                            {
                                itemcount.Add(listWorkflowCount);
                            }
                            if (listUserCustomerAction > 0)
                            {
                                itemcount.Add(listUserCustomerAction);
                            }
                            if (listFormCount > 0)
                            {
                                itemcount.Add(listFormCount);
                            }
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Each single-row list case writes its row even when its total is 0,
                        // unlike the multi-level layouts, which drop zero-valued optional list
                        // rows.
                        case (int)SPTreeNodeType.ListContentTypes:

                            item.Add("Statistics");
                            item.Add("List Content Types");

                            itemcount.Add(0);
                            itemcount.Add(listcontentTypeCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        case (int)SPTreeNodeType.ListColumns:

                            item.Add("Statistics");
                            item.Add("List Columns");

                            itemcount.Add(0);
                            itemcount.Add(listFieldCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // The label keeps the spelling "List Event Recievers" used in every other
                        // case, so all layouts show the same text.
                        case (int)SPTreeNodeType.ListReceivers:

                            item.Add("Statistics");
                            item.Add("List Event Recievers");
                            itemcount.Add(0);
                            itemcount.Add(listReceiverCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        case (int)SPTreeNodeType.ListForms:

                            item.Add("Statistics");
                            item.Add("List Forms");

                            itemcount.Add(0);
                            itemcount.Add(listFormCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // The label text "List User CustomerAction" matches the multi-level
                        // layouts, and the count is the summed ListUserCustomActions.
                        case (int)SPTreeNodeType.ListUserCustomerActions:

                            item.Add("Statistics");
                            item.Add("List User CustomerAction");
                            itemcount.Add(0);
                            itemcount.Add(listUserCustomerAction);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        case (int)SPTreeNodeType.ListWorkflowAssociations:

                            item.Add("Statistics");
                            item.Add("List Workflow Association");
                            itemcount.Add(0);
                            itemcount.Add(listWorkflowCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        case (int)SPTreeNodeType.ListViews:

                            item.Add("Statistics");
                            item.Add("List Views");
                            itemcount.Add(0);
                            itemcount.Add(listViewCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                        // Site Solutions shows the job-wide sum from the site collection loop. A
                        // node type with no case here leaves item, itemcount, columns and data all
                        // empty.
                        case (int)SPTreeNodeType.SiteSolutions:

                            item.Add("Statistics");
                            item.Add("Site Solutions");
                            itemcount.Add(0);
                            itemcount.Add(siteSolutionCount);
                            columns.Add("Url");
                            columns.Add("Inventory User");
                            columns.Add("Inventory Time");
                            columns.Add("Inventory Tool Version");
                            columns.Add("Version");
                            data.Add(taskSettings.SourceSite.URL);
                            data.Add(taskSettings.SourceSite.DomainUserName);
                            data.Add(date.ToString());
                            data.Add("1.0.0");
                            data.Add(taskSettings.SourceSite.ServerVersion);
                            break;
                    }


                    // dataReports maps each Info label to its value. Add throws ArgumentException
                    // on a repeated label, which none of the cases above produce. With empty lists
                    // the Info rows, the hyperlink and the count block are all skipped, and only
                    // the "Info" heading is written.
                    Dictionary<string, string> dataReports = new Dictionary<string, string>();
                    for (int j = 0; j < data.Count; j++)
                    {
                        dataReports.Add(columns[j], data[j]);
                    }
                    //Create and populate summary sheet

                    //Adding a new worksheet for Summary
                    var workBookPart = spreadSheetDocument.AddWorkbookPart();
                    // A package made by SpreadsheetDocument.Create has no workbook part until
                    // AddWorkbookPart. Its Workbook root must exist before the Sheets element can
                    // be attached to it.
                    workBookPart.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook();

                    // One worksheet part with an empty SheetData. Every row below is appended to
                    // that SheetData in the order written, and counter keeps the row indices
                    // increasing: row 3, Info rows from 4, the Farm table from 15, then the count
                    // block.
                    var worksheetPart = workBookPart.AddNewPart<WorksheetPart>();
                    worksheetPart.Worksheet = new DocumentFormat.OpenXml.Spreadsheet.Worksheet(new SheetData());

                    var sheets = spreadSheetDocument.WorkbookPart.Workbook.AppendChild<DocumentFormat.OpenXml.Spreadsheet.Sheets>(new Sheets());
                    // The Sheet entry links the name "Summary" to the worksheet part through the
                    // relationship id returned by GetIdOfPart. SheetId 1 is the only sheet id in
                    // this workbook.
                    Sheet sheet = new Sheet()
                    {
                        Id = spreadSheetDocument.WorkbookPart.GetIdOfPart(worksheetPart),
                        SheetId = 1,
                        Name = "Summary"
                    };

                    // Once the sheet is registered, columns A and B are set to width 35 and column
                    // D, under the D15 heading of the Farm layout, to 25. Column C keeps its
                    // default width.
                    sheets.Append(sheet);

                    //Setting the width for the columns
                    // Column A
                    this.SetColumnWidth(worksheetPart.Worksheet, 1, 35); // ColumnWidth

                    // Column B
                    this.SetColumnWidth(worksheetPart.Worksheet, 2, 35); // ColumnWidth

                    // Column D
                    this.SetColumnWidth(worksheetPart.Worksheet, 4, 25); // ColumnWidth


                    //Fetch the worksheet data and populate cell components with data
                    var excelWorkSheetdata = worksheetPart.Worksheet.GetFirstChild<SheetData>();

                    //Assign the created style document
                    progress("Creating Style Document...Done\n");
                    // The stylesheet part is added and saved before any cell is written. The
                    // StyleIndex values used below (1, 3, 5, 7, 8, 9) are positions in the cell
                    // formats of the stylesheet CreateStylesheet returns, so changing the order of
                    // that stylesheet changes how these cells look.
                    WorkbookStylesPart spd = spreadSheetDocument.WorkbookPart.AddNewPart<WorkbookStylesPart>();
                    spd.Stylesheet = CreateStylesheet();
                    spd.Stylesheet.Save();

                    //Populate the summary sheet created based on data from the task node.
                    int counter = 4;
                    // number and numbers are shared out-targets for every TryParse below, and
                    // TryParse sets them to 0 when parsing fails. counter starts at 4, the first
                    // Info row, just below the heading in row 3.
                    double number = 0.0;
                    Int64 numbers = 0;
                    // tableNameFromTree and cellData are reused scratch strings for heading text
                    // and cell text throughout the method.
                    string tableNameFromTree = "";
                    string cellData = "";
                    int summaryCount = 1;

                    // The enum member's name is used only to test for Farm before the reader
                    // table. For an int with no named member the conversion yields its digits, so
                    // the test is false.
                    string selectedTreeNodeType = Convert.ToString((SPTreeNodeType)selectedtreeNode);
                    //Writing the header for Sheet.

                    var headerRow = new Row() { RowIndex = 3 };
                    // Row 3 holds only the "Info" heading, in A3 with style 5. The row is appended
                    // before any Info row so that row indices stay in ascending order.
                    tableNameFromTree = "Info";
                    Cell headerCell = new Cell()
                    {
                        CellValue = new CellValue(tableNameFromTree),


                        CellReference = "A3",
                        DataType = CellValues.String,
                        StyleIndex = 5
                    };

                    headerRow.AppendChild(headerCell);

                    excelWorkSheetdata.AppendChild(headerRow);
                    // Each dataReports entry takes one row from row 4, with the label in column A
                    // and the value in column B. For example, a five-field block fills rows 4 to 8
                    // and leaves counter at 9 after the loop.
                    if (dataReports.Count > 0)
                    {
                        //Writing rows with values
                        foreach (KeyValuePair<string, string> dataReport in dataReports)
                        {
                            // Row
                            var row = new Row() { RowIndex = (UInt32)counter };

                            //Cell 1

                            cellData = dataReport.Key.ToString();
                            // ToString on the string value returns the same text. It is then
                            // tested for the label that needs special handling.
                            string cellVal = dataReport.Value.ToString();
                            // The entry whose label equals columns[0], "Url" in every case, gets
                            // style 1 on its label. Its value stays a String cell even if it could
                            // parse as a number.
                            if (cellData == columns[0])
                            {
                                Cell cell = new Cell()
                                {
                                    CellValue = new CellValue(cellData),
                                    CellReference = this.GetColumnName(0) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 1
                                };

                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(cellVal),
                                    CellReference = this.GetColumnName(1) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 7
                                };
                                row.AppendChild(cell);
                                row.AppendChild(cell2);
                            }
                            else if (double.TryParse(cellVal, out number) || Int64.TryParse(cellData, out numbers))
                            {
                                // This branch runs when the value parses as a double, or when the
                                // label parses as a whole number. The value is rewritten from
                                // number with the invariant culture, so the stored cell text
                                // always uses a period as decimal separator. For example, in a
                                // culture with a comma separator, "2,5" is stored as "2.5" and
                                // typed Number.
                                cellVal = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                Cell cell = new Cell()
                                {
                                    CellValue = new CellValue(cellData),
                                    CellReference = this.GetColumnName(0) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 8
                                };
                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(cellVal),
                                    CellReference = this.GetColumnName(1) + counter.ToString(),
                                    DataType = CellValues.Number,
                                    StyleIndex = 7
                                };
                                row.AppendChild(cell);
                                row.AppendChild(cell2);
                            }
                            else
                            {
                                // Values that do not parse stay text, with the same styles as the
                                // numeric branch: 8 for the label and 7 for the value.
                                Cell cell = new Cell()
                                {
                                    CellValue = new CellValue(cellData),
                                    CellReference = this.GetColumnName(0) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 8
                                };
                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(cellVal),
                                    CellReference = this.GetColumnName(1) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 7
                                };
                                row.AppendChild(cell);
                                row.AppendChild(cell2);

                            }
                            // Each row is appended once both of its cells are in place, and
                            // counter advances one row per entry.
                            excelWorkSheetdata.AppendChild(row);
                            counter++;

                        }
                        // The extra step leaves one blank row after the Info block. For a
                        // five-field block, counter goes from 9 to 10, so the count block starts
                        // at row 10. In the Farm layout this value is later replaced by 16.
                        counter++;

                        //Adding hyperlink for URL
                        worksheetPart.AddHyperlinkRelationship(new System.Uri(data[0], UriKind.Absolute), true, "rId1");

                        //Adding Hyperlink in Cell B4
                        DocumentFormat.OpenXml.Spreadsheet.Hyperlinks hyperlinks = new DocumentFormat.OpenXml.Spreadsheet.Hyperlinks();
                        // AddHyperlinkRelationship needs data[0] to be an absolute URI. Otherwise
                        // the Uri constructor throws UriFormatException, and the catch below
                        // closes the document and rethrows. The relationship is given the id
                        // "rId1" explicitly so the Hyperlink element can point to it by the same
                        // string. B4 is the value cell of "Url", the first label added.
                        DocumentFormat.OpenXml.Spreadsheet.Hyperlink hyperlink = new DocumentFormat.OpenXml.Spreadsheet.Hyperlink();
                        hyperlink.Reference = "B4";
                        hyperlink.Id = "rId1";

                        hyperlinks.Append(hyperlink);
                        // The Hyperlinks element is appended to the worksheet root after its
                        // existing children, and it is built only when there are Info rows to link
                        // from.
                        worksheetPart.Worksheet.Append(hyperlinks);
                    }

                    //Creating Farms Table
                    if (selectedTreeNodeType == SPTreeNodeType.Farm.ToString())
                    {
                        // Farm only: the reader's result set is copied into the sheet as a table.
                        // fieldCount fixes the number of columns for the name row and for every
                        // data row, and it also sets where the hierarchy labels go.
                        int fieldCount = dataReader.FieldCount;
                        // oxlcolumns1 holds the column letter from GetColumnName for each reader
                        // field index.
                        string[] oxlcolumns1 = new string[fieldCount];
                        for (int i = 0; i < fieldCount; i++)
                        {
                            oxlcolumns1[i] = this.GetColumnName(i);

                        }

                        //Write Headers
                        var row1Data = new Row() { RowIndex = 15 };


                        // Row 15 carries two headings, "Full Inventory Report" in A15 and
                        // "Hierarchical Structure" in D15, both with style 5.
                        tableNameFromTree = "Full Inventory Report";
                        Cell cell1Data = new Cell()
                        {
                            CellValue = new CellValue(tableNameFromTree),


                            CellReference = "A15",
                            DataType = CellValues.String,
                            StyleIndex = 5
                        };

                        row1Data.AppendChild(cell1Data);




                        Cell cell2Data = new Cell()
                        {
                            CellValue = new CellValue("Hierarchical Structure"),


                            CellReference = "D15",
                            DataType = CellValues.String,
                            StyleIndex = 5
                        };


                        row1Data.AppendChild(cell2Data);

                        // Row 15 is appended before the loop, so the reader rows from 16 onward
                        // follow it in ascending order.
                        excelWorkSheetdata.AppendChild(row1Data);
                        // Index 3 is the column that receives the hierarchy labels, the same
                        // column as the D15 heading, unless the reader's own columns reach it.
                        int tilesCount = 3;
                        tableNameFromTree = "";
                        // tiles holds the hierarchy labels in the order they are attached to data
                        // rows. The first labelled row gets "Feature Definitions", the second
                        // "Servers", and so on. i1 is the index into tiles, and tile marks that
                        // the current row had a column B field.
                        List<string> tiles = new List<string>();
                        tiles.Add("Feature Definitions");
                        tiles.Add("Servers");
                        tiles.Add("Services");
                        tiles.Add("Farm Solutions");
                        tiles.Add("Web Applications");
                        tiles.Add("");
                        bool tile = false;
                        int i1 = 0;

                        // counter 16 is both the row for the reader's column names and the sign
                        // that the name row has not been written yet.
                        counter = 16;
                        // Each ReadAsync advances one record, and the loop ends when it returns
                        // false. Cancellation is checked per record, and returning leaves the rows
                        // built so far in the SheetData while skipping the explicit Save and
                        // Close.
                        while (await dataReader.ReadAsync())
                        {
                            if (token.IsCancellationRequested)
                            {
                                return;
                            }
                            // On the first record, the field names from GetName are written at row
                            // 16 and counter moves to 17. The same record then falls through to
                            // the counter > 16 branch and is written at row 17, so no record is
                            // skipped. For example, with three records the sheet gets rows 16
                            // (names), 17, 18 and 19.
                            if (counter == 16)
                            {
                                var row1 = new Row() { RowIndex = (UInt32)counter };

                                for (int i = 0; i < fieldCount; i++)
                                {
                                    cellData = dataReader.GetName(i).ToString();
                                    Cell cell = new Cell()
                                    {
                                        CellValue = new CellValue(cellData),


                                        CellReference = this.GetColumnName(i) + counter,
                                        DataType = CellValues.String,
                                        StyleIndex = 1
                                    };

                                    // Field name cells use style 1, the same header style as the
                                    // "Url" label and the "Statistics" row.
                                    row1.AppendChild(cell);
                                }

                                excelWorkSheetdata.AppendChild(row1);
                                counter++;

                            }

                            if (counter > 16)
                            {
                                // Every field of the record becomes one cell in the column
                                // GetColumnName gives for its index. number is reset to 0 before
                                // each field.
                                var row = new Row() { RowIndex = (UInt32)counter };

                                for (int i = 0; i < fieldCount; i++)
                                {
                                    // A DBNull field gives an empty string here. An empty string
                                    // fails both TryParse calls, so it is written as an empty text
                                    // cell.
                                    cellData = dataReader.GetValue(i).ToString();
                                    number = 0.0;
                                    // Column "B" is handled apart so that each labelled row gets
                                    // its hierarchy label after its last cell. The tile flag
                                    // carries that fact to the check further down.
                                    if (this.GetColumnName(i) == "B")
                                    {
                                        // A field in column B sets tile, so that once the last
                                        // field of this row is written, the row may receive a
                                        // hierarchy label. The column B cell uses style 7 whether
                                        // numeric or text, while other columns use 8.
                                        tile = true;
                                        if (double.TryParse(cellData, out number) || Int64.TryParse(cellData, out numbers))
                                        {
                                            cellData = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                            Cell cell = new Cell()
                                            {
                                                CellValue = new CellValue(cellData),


                                                CellReference = this.GetColumnName(i) + counter,
                                                DataType = CellValues.Number,
                                                StyleIndex = 7
                                            };

                                            row.AppendChild(cell);
                                        }
                                        else
                                        {
                                            Cell cell = new Cell()
                                            {
                                                CellValue = new CellValue(cellData),


                                                CellReference = this.GetColumnName(i) + counter,
                                                DataType = CellValues.String,
                                                StyleIndex = 7
                                            };

                                            row.AppendChild(cell);
                                        }
                                    }
                                    else if (double.TryParse(cellData, out number) || Int64.TryParse(cellData, out numbers))
                                    {
                                        // Same numeric rule as in the Info block: the parsed
                                        // number is rewritten with the invariant culture and
                                        // stored as a Number cell with style 8.
                                        cellData = number.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                        Cell cell = new Cell()
                                        {
                                            CellValue = new CellValue(cellData),


                                            CellReference = this.GetColumnName(i) + counter,
                                            DataType = CellValues.Number,
                                            StyleIndex = 8
                                        };

                                        row.AppendChild(cell);
                                    }

                                    else
                                    {
                                        // Fields that do not parse stay String cells with style 8.
                                        Cell cell = new Cell()
                                        {
                                            CellValue = new CellValue(cellData),


                                            CellReference = this.GetColumnName(i) + counter,
                                            DataType = CellValues.String,
                                            StyleIndex = 8
                                        };

                                        row.AppendChild(cell);
                                    }

                                    // The label is added only while counter is at most 21, and
                                    // only after the last field. So data rows 17 to 21 can be
                                    // labelled, at most five rows, taking tiles entries 0 to 4 in
                                    // order. Its column index is Math.Max(3, fieldCount): with 2
                                    // fields the label goes to index 3, under the D15 heading, and
                                    // with 6 fields to index 6, just past the last data column.
                                    if (counter <= 21 && tile && i == fieldCount - 1)
                                    {
                                        tableNameFromTree = tiles[i1].ToString();
                                        Cell cell1 = new Cell()
                                        {
                                            CellValue = new CellValue(tableNameFromTree),


                                            CellReference = this.GetColumnName(Math.Max(tilesCount, fieldCount)) + counter,
                                            DataType = CellValues.String,
                                            StyleIndex = 9
                                        };

                                        row.AppendChild(cell1);
                                        i1++;
                                        // Clearing tile means the next row needs its own column B
                                        // field before it can be labelled.
                                        tile = false;
                                    }

                                }

                                // The row is appended after all its cells, counter moves to the
                                // next row, and progress gets one "In process" message per record.
                                excelWorkSheetdata.AppendChild(row);
                                counter++;
                                summaryCount = summaryCount + 2;

                                progress("In process");
                            }
                        }

                        //Scope starting at 32nd row, or after the table when it runs past that
                        counter = Math.Max(32, counter + 1);
                    }

                    //Creating table count in Summary Page
                    char oxlCount = 'A';
                    // The count block writes labels in column A and counts in column B, using
                    // fixed letters rather than GetColumnName.
                    char oxlCount1 = 'B';

                    // itemcounts pairs item[i] with itemcount[i]. The loop runs to
                    // itemcount.Count, so item must have at least that many entries. A repeated
                    // label would make Add throw ArgumentException.
                    Dictionary<string, int?> itemcounts = new Dictionary<string, int?>();
                    for (int i = 0; i < itemcount.Count; i++)
                    {
                        itemcounts.Add(item[i], itemcount[i]);
                    }


                    // summaryCount2 counts rows written in the Farm layout. checkFeature is the
                    // column index passed to GetColumnLetter for the hierarchy label, and it moves
                    // right at fixed labels. oldIndex holds the current row's label.
                    int summaryCount2 = 0;
                    int checkFeature = 3;
                    string oldIndex = "";

                    // One row per label, starting at counter. That is row 10 for a node with a
                    // five-field Info block, and row 32 or later for Farm after the reader table.
                    foreach (KeyValuePair<string, int?> itemCount in itemcounts)
                    {
                        // Row
                        var row2 = new Row() { RowIndex = (UInt32)counter };
                        cellData = itemCount.Key.ToString();
                        string cellVal = itemCount.Value.ToString();
                        Cell cell;
                        Cell cell1;
                        // The first entry, "Statistics", becomes a heading row with "Count" in
                        // column B, both with style 1. Its placeholder count is not shown.
                        if (cellData == item[0])
                        {
                            cell = new Cell()


                            {
                                CellValue = new CellValue(cellData),


                                CellReference = oxlCount + counter.ToString(),
                                DataType = CellValues.String,
                                StyleIndex = 1
                            };

                            cell1 = new Cell()
                            {
                                CellValue = new CellValue("Count"),


                                CellReference = oxlCount1 + counter.ToString(),
                                DataType = CellValues.String,
                                StyleIndex = 1
                            };
                        }
                        else
                        {

                            // Every other entry writes its label with no StyleIndex, so the first
                            // cell format applies, and its count as a Number cell with style 3.
                            cell = new Cell()
                            {
                                CellValue = new CellValue(cellData),


                                CellReference = oxlCount + counter.ToString(),
                                DataType = CellValues.String
                            };
                            cell1 = new Cell()
                            {
                                CellValue = new CellValue(cellVal),


                                CellReference = oxlCount1 + counter.ToString(),
                                DataType = CellValues.Number,
                                StyleIndex = 3
                            };

                        }
                        // The hierarchy labels here depend on scope, a member compared with
                        // SPTreeNodeType values, not on selectedtreeNode. So the layout that runs
                        // and the set of rows built are chosen separately.
                        if (scope == (int)SPTreeNodeType.Farm)
                        {

                            summaryCount2++;
                            // In the Farm layout the first six rows, Statistics through Web
                            // Applications with the Farm rows, get no label. From the seventh row
                            // on, each row gets its own label in a third cell. With the Farm rows,
                            // Content Databases through Site Collections and any template or
                            // solution rows go to index 3, "Sites" moves the label to 4, and "List
                            // Content Types" moves it to 5.
                            if (summaryCount2 >= 7)
                            {
                                oldIndex = (itemCount.Key.ToString());
                                if (oldIndex == "Sites" || oldIndex == "List Content Types")
                                {
                                    checkFeature = checkFeature + 1;
                                }
                                else if (oldIndex == "Statistics")
                                {
                                    oldIndex = "Farm";
                                }
                                // The label cell repeats the row's own label with style 9, the
                                // same style as the hierarchy labels beside the reader table.
                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(oldIndex),


                                    CellReference = this.GetColumnLetter(checkFeature) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 9
                                };
                                // Cells are appended in column order (A, B, then the label
                                // column), and counter advances once per row in every branch.
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                row2.AppendChild(cell2);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                            else
                            {
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                        }
                        else if (scope == (int)SPTreeNodeType.WebApplications)
                        {
                            // Web application layout: every row except Statistics gets a label.
                            // checkFeature moves to 4 at "Content Databases", to 5 at "Sites" and
                            // to 6 at "List Content Types". With the WebApplications rows, "Web
                            // Applications" sits at index 3, "Content Databases" through the site
                            // collection rows at 4, the web rows at 5 and the list rows at 6.
                            oldIndex = (itemCount.Key.ToString());
                            if (oldIndex == "Feature Definitions" || oldIndex == "Content Databases" || oldIndex == "Sites" || oldIndex == "List Content Types")
                            {
                                checkFeature = checkFeature + 1;
                            }
                            // The Statistics heading row gets only its two cells, with no
                            // hierarchy label.
                            if (oldIndex != "Statistics")
                            {
                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(oldIndex),


                                    CellReference = this.GetColumnLetter(checkFeature) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 9
                                };
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                row2.AppendChild(cell2);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                            else
                            {
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                        }
                        else if (scope == (int)SPTreeNodeType.SiteCollections)
                        {
                            // Site collection layout: the same label and step rules as the web
                            // application layout. With the SiteCollections rows, "Site
                            // Collections" and any template or solution rows sit at index 3,
                            // "Sites" through "Lists and Libraries" at 4, and the list rows from
                            // "List Content Types" at 5.
                            oldIndex = (itemCount.Key.ToString());
                            if (oldIndex == "Feature Definitions" || oldIndex == "Content Databases" || oldIndex == "Sites" || oldIndex == "List Content Types")
                            {
                                checkFeature = checkFeature + 1;
                            }
                            if (oldIndex != "Statistics")
                            {
                                Cell cell2 = new Cell()
                                {
                                    CellValue = new CellValue(oldIndex),


                                    CellReference = this.GetColumnLetter(checkFeature) + counter.ToString(),
                                    DataType = CellValues.String,
                                    StyleIndex = 9
                                };
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                row2.AppendChild(cell2);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                            else
                            {
                                row2.AppendChild(cell);
                                row2.AppendChild(cell1);
                                excelWorkSheetdata.AppendChild(row2);
                                counter++;
                            }
                        }
                        else
                        {
                            // Any other scope writes just the label and count, with no hierarchy
                            // column.
                            row2.AppendChild(cell);
                            row2.AppendChild(cell1);
                            excelWorkSheetdata.AppendChild(row2);
                            counter++;
                        }
                    }

                    // The workbook is saved and the package closed before the final progress
                    // message, so that message appears only after a successful close.
                    spreadSheetDocument.WorkbookPart.Workbook.Save();
                    spreadSheetDocument.Close();
                    progress("Created Farms Table....Done\n");
                }
                catch (Exception)
                {
                    // The exception is rethrown once the document is closed.
                    spreadSheetDocument.Close();
                    // Close runs before the bare throw, so the caller receives the caught
                    // exception with its stack trace after the document has been closed.
                    throw;
                }
            }
        }
        #endregion
    }
}
