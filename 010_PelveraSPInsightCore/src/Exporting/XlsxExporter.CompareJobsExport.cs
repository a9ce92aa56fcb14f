/*
 * Builds a compare report workbook from inventory snapshots stored for several scan jobs.
 * AuthenticateUserAsync first fills the shared farm, webApps, siteCols, webs and lists collections
 * with every row whose JobId matches one of the selected tree nodes. It then uses _nodeType to
 * choose which sheet labels go to the summary page and which nested exporter writes the detail
 * sheets. Each nested exporter is constructed with this instance, and that instance plus the
 * cancellation token are the only inputs it receives here. Within a case the order is: summary
 * page, hand the cancellation source to the progress indicator, the awaited detail export,
 * exportwithLogo, and then closing the indicator.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Models.DataModels;
using WebApplication = Pelvera.SPInsight.Core.Models.DataModels.WebApplication;
using OPC = DocumentFormat.OpenXml.Packaging;
using Ap = DocumentFormat.OpenXml.ExtendedProperties;
using A = DocumentFormat.OpenXml.Drawing;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;
using X = DocumentFormat.OpenXml.Spreadsheet;
using Web = Pelvera.SPInsight.Core.Models.DataModels.Web;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// XlsxExporter class
    /// </summary>
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Loads the stored inventory data of the selected jobs and exports the compare report for the selected node type
        /// </summary>
        /// <param name="dbConString">Database connection string</param>
        public async Task AuthenticateUserAsync(string dbConString = "")
        {
            // Any exception escaping the steps below lands in the outer catch, which logs it,
            // closes the progress dialog and passes it on to the caller. exportwithLogo is skipped.
            try
            {
                // A new source is created for each call. Its token goes to both the summary page
                // and the detail export, and the same source object is later given to the
                // indicator. Nothing else holds it, so when there is no indicator nothing can
                // cancel the token.
                CancellationTokenSource cts = new CancellationTokenSource();
                // The check reads the connectionString field. A null field is not equal to "" and
                // skips the lookup, so the context below receives null in that case.
                if(connectionString == "")
                {
                    // This local has the same name as the field, so inside this block the
                    // assignment needs this. to reach the field rather than the local.
                    DBConnectionString connectionString = new Models.DataModels.DBConnectionString();
                    // The looked-up string is stored in the field, so later calls on the same
                    // instance find it non-empty and skip the lookup.
                    this.connectionString = connectionString.GetConnectionString();
                }
                // A single context serves every job's queries in the loop below, and the queries
                // run one job at a time in selection order.
                this.ctx = new SharePointContext(this.connectionString);
                
                // Results accumulate across jobs because AddRange appends. With nodes for jobs 4
                // and 7, each collection ends up holding the rows of job 4 followed by the rows of
                // job 7. If two nodes share a JobId, that job's rows are added twice, because
                // nothing filters duplicates.
                foreach (SPTreeNodeInformation information in this._informations)
                {
                    // This try covers one job. A failing query is logged and the loop moves on to
                    // the next job, so the export still runs with whatever was loaded. Rows
                    // appended before the failure stay: if a job's WebApplications query throws,
                    // its farm rows are kept but it gets no web applications, site collections,
                    // webs or lists.
                    try
                    {
                        // AsNoTracking loads detached entities that the context does not track for
                        // changes. This farm query has no ToList, so AddRange enumerates it
                        // directly.
                        this.farm.AddRange(from argument in this.ctx.Farms.AsNoTracking()
                                           where argument.JobId == information.JobId
                                           select argument);
                        // Each query filters on JobId in the database, and ToList materializes the
                        // matching rows before they are appended to the shared collection.
                        this.webApps.AddRange((from webApp in this.ctx.WebApplications.AsNoTracking()
                                              where webApp.JobId == information.JobId
                                              select webApp).ToList());
                        this.siteCols.AddRange((from siteCollection in this.ctx.SiteCollections.AsNoTracking()
                                               where siteCollection.JobId == information.JobId
                                               select siteCollection).ToList());
                        this.webs.AddRange((from web in this.ctx.Webs.AsNoTracking()
                                           where web.JobId == information.JobId
                                           select web).ToList());
                        // These five entity sets are the only data this method fetches. None of
                        // the node-type cases below read them directly.
                        this.lists.AddRange((from list in this.ctx.Lists.AsNoTracking()
                                            where list.JobId == information.JobId
                                            select list).ToList());
                        
                    }
                    catch (Exception ex)
                    {
                        // The log entry uses the same source and method tags as the outer catch,
                        // so a per-job failure and a whole-export failure differ in the log only
                        // by their exception.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareExcel", ex);
                    }
                }

                // _nodeType sets the scope of the report. Farm and Site register every sheet label
                // beneath them, while each remaining case registers only its own label. Types with
                // no case of their own, such as WebApplication or Server, fall through to default.
                switch (this._nodeType)
                {
                    case SPTreeNodeType.Farm:

                        // The Farm report registers 31 labels, running from farm-level objects
                        // down to list content metadata. CompareSummaryPage receives these
                        // node-type and label pairs.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Farm, "Farm");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.FeatureDefinition, "Feature Definitions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Server, "Servers");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Service, "Services");                        
                        this.sptreeNodedictionary.Add(SPTreeNodeType.FarmSolution, "Farm Solutions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WebApplication, "Web Applications");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ContentDatabase, "Content DataBases");                                                                        
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WebApplicationFeature, "Web Application Features");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Site, "Sites");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteCollection, "Site Collections Settings");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteFeature, "Site Features");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteColumn, "Site Columns");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Group, "Site Groups");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteContentType, "Site Content Types");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.User, "Site Users");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteTemplates, "Site Templates");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListTemplates, "List Templates");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissions, "Site Permissions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WebPart, "Web Parts");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissionLevel, "Site Permission Levels");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.List, "Lists and Libraries");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentType, "List Content Types");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListColumn, "List Columns");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.EventReciever, "List Event Receivers");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListView, "List Views");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WorkflowAssociation, "List Workflow Association");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.UserCustomAction, "List User Customer Action");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListForm, "List Forms");
                        // ListWebPart has the same "Web Parts" caption as WebPart, so two summary
                        // entries share that text.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListWebPart, "Web Parts");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListPermission, "List Permissions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentWithMetaData, "List Content Metadata");
                        
                        // The summary page is written before any detail sheet, and before the
                        // indicator receives the cancellation source. Every case passes null as
                        // the last argument in the same way.
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Farm and Service
                        // Although 31 labels were registered above, this case awaits only one
                        // nested exporter, Farm.
                        XlsxExporter.Farm farm = new XlsxExporter.Farm(this);
                        // The indicator is optional. Without one there is nothing to hand the
                        // source to and nothing to close afterwards.
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        // The await ensures exportwithLogo runs only after CompareFarmExport has
                        // completed. An exception from the export skips the logo step and goes to
                        // the outer catch.
                        await farm.CompareFarmExport(cts.Token);
                        #endregion
                        // In every handled case, the logo step comes after the data export and
                        // before the dialog closes.
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            // This call closes the dialog when the export succeeds. When it fails,
                            // the outer catch closes the dialog instead.
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.Site:

                        // The Site report registers 23 labels, from Sites down to list content
                        // metadata. This is the Farm set without its eight farm and web
                        // application entries.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Site, "Sites");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteCollection, "Site Collections Settings");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteFeature, "Site Features");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteColumn, "Site Columns");                        
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Group, "Site Groups");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteContentType, "Site Content Types");                        
                        this.sptreeNodedictionary.Add(SPTreeNodeType.User, "Site Users");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteTemplates, "Site Templates");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListTemplates, "List Templates");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissions, "Site Permissions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WebPart, "Web Parts");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissionLevel, "Site Permission Levels");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.List, "Lists and Libraries");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentType, "List Content Types");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListColumn, "List Columns");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.EventReciever, "List Event Receivers");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListView, "List Views");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WorkflowAssociation, "List Workflow Association");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.UserCustomAction, "List User Customer Action");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListForm, "List Forms");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListWebPart, "Web Parts");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListPermission, "List Permissions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentWithMetaData, "List Content Metadata");

                        // The summary page uses the same "Summary" title and call shape as in the
                        // Farm case, with only the registered labels changing.
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Sites
                        // A single Sites exporter covers the whole site scope, and it is awaited
                        // with the same token.
                        XlsxExporter.Sites se = new XlsxExporter.Sites(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        // A failure or cancellation surfacing from CompareSiteExport skips
                        // exportwithLogo and reaches the outer catch.
                        await se.CompareSiteExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SiteFeature:

                        // From here on each case registers one label, so the summary page lists
                        // only that one sheet.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteFeature, "Site Features");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Feature
                        // SiteFeatures writes the detail sheet for the single label registered
                        // above.
                        XlsxExporter.SiteFeatures siteFeature = new XlsxExporter.SiteFeatures(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await siteFeature.CompareSiteFeaturesExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SiteColumn:

                        // Site columns get their own single-label report.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteColumn, "Site Columns");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Columns
                        // The SiteColumns exporter receives this instance in the same way as every
                        // other nested exporter.
                        XlsxExporter.SiteColumns siteColumn = new XlsxExporter.SiteColumns(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await siteColumn.CompareSiteColumnsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.Group:

                        // Group nodes are reported under the caption "Site Groups", the same text
                        // the Farm and Site reports use.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.Group, "Site Groups");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Groups
                        // SiteGroups is awaited through CompareSiteGroupsExport with the shared
                        // token.
                        XlsxExporter.SiteGroups sg = new XlsxExporter.SiteGroups(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await sg.CompareSiteGroupsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SiteContentType:

                        // Site content types are registered alone here. The ListContentType case
                        // below uses a different exporter class.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteContentType, "Site Content Types");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Content Type
                        // SiteContentTypes (plural) serves this case, and its
                        // CompareSiteContentTypesExport method is awaited.
                        XlsxExporter.SiteContentTypes siteContentType = new XlsxExporter.SiteContentTypes(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await siteContentType.CompareSiteContentTypesExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.User:

                        // User nodes appear on the summary page as "Site Users".
                        this.sptreeNodedictionary.Add(SPTreeNodeType.User, "Site Users");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Users
                        // SiteUsers writes the detail sheet for users.
                        XlsxExporter.SiteUsers su = new XlsxExporter.SiteUsers(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await su.CompareSiteUsersExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SiteTemplates:

                        // Site templates and list templates are handled by separate cases, each
                        // registering only its own label.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SiteTemplates, "Site Templates");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Templates
                        // SiteTemplates is awaited before the logo step, like every other
                        // exporter.
                        XlsxExporter.SiteTemplates st = new XlsxExporter.SiteTemplates(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await st.CompareSiteTemplatesExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListTemplates:

                        // The ListTemplates case is listed among the site-level cases, and its
                        // label matches the one used in the Farm and Site reports.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListTemplates, "List Templates");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Template
                        XlsxExporter.ListTemplates lt = new XlsxExporter.ListTemplates(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await lt.CompareListTemplatesExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SitePermissions:

                        // Site permissions and site permission levels are separate cases with
                        // separate exporters.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissions, "Site Permissions");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Permissions
                        // SitePermissions writes the permission sheet for the selected jobs.
                        XlsxExporter.SitePermissions sp = new XlsxExporter.SitePermissions(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await sp.CompareSitePermissionsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.SitePermissionLevel:

                        this.sptreeNodedictionary.Add(SPTreeNodeType.SitePermissionLevel, "Site Permission Levels");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Site Permission Level
                        // SitePermissionLevels writes the permission level sheet.
                        XlsxExporter.SitePermissionLevels spl = new XlsxExporter.SitePermissionLevels(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await spl.CompareSitePermissionLevelsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.List:

                        // The List node is captioned "List and Library" here, while the Farm and
                        // Site reports use "Lists and Libraries". The ten list-level labels that
                        // follow match theirs.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.List, "List and Library");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentType, "List Content Types");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListColumn, "List Columns");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.EventReciever, "List Event Receivers");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListView, "List Views");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WorkflowAssociation, "List Workflow Association");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.UserCustomAction, "List User Customer Action");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListForm, "List Forms");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListWebPart, "Web Parts");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListPermission, "List Permissions");
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentWithMetaData, "List Content Metadata");

                        // Eleven labels reach the summary page in this case, although only one
                        // exporter call follows.
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List
                        // LibraryAndList is the only exporter invoked for the list scope, through
                        // CompareListExport.
                        XlsxExporter.LibraryAndList ListAndLibrary = new XlsxExporter.LibraryAndList(this);
                        if (indicator != null && indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListAndLibrary.CompareListExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListContentType:

                        // List content types are registered alone when the selected node is a list
                        // content type.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentType, "List Content Types");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Content Type
                        // List content types go through the SiteContentType class (singular),
                        // which is a different class from the SiteContentTypes class used for site
                        // content types.
                        XlsxExporter.SiteContentType ListContentTypes = new XlsxExporter.SiteContentType(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        // The singular class is called through CompareListContentTypeExport rather
                        // than a site-level method.
                        await ListContentTypes.CompareListContentTypeExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListColumn:

                        // List columns form a one-label report.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListColumn, "List Columns");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Columns
                        // The ListColumns exporter is awaited through CompareListColumnExport.
                        XlsxExporter.ListColumns ListColumn = new XlsxExporter.ListColumns(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListColumn.CompareListColumnExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.EventReciever:

                        // The node type and its label keep the EventReciever spelling as it stands
                        // in the enum.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.EventReciever, "List Event Receivers");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Event Receiver
                        // Event receivers are exported by the EventReceiver class through
                        // CompareListEventRecieverExport.
                        XlsxExporter.EventReceiver ListEventReciever = new XlsxExporter.EventReceiver(this);
                        if (indicator != null)
                        {                                                        
                        indicator.CancellationTokenSource(cts);
                        }
                        await ListEventReciever.CompareListEventRecieverExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.WorkflowAssociation:

                        // Workflow associations appear on the summary page as "List Workflow
                        // Association".
                        this.sptreeNodedictionary.Add(SPTreeNodeType.WorkflowAssociation, "List Workflow Association");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region Workflows
                        // The Workflows exporter handles workflow associations through
                        // CompareListWorkflowsExport.
                        XlsxExporter.Workflows ListWorkflows = new XlsxExporter.Workflows(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListWorkflows.CompareListWorkflowsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListForm:

                        // List forms get a single-label report.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListForm, "List Forms");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Forms
                        // ListForms is awaited through CompareListFormsExport.
                        XlsxExporter.ListForms ListForms = new XlsxExporter.ListForms(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListForms.CompareListFormsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListView:

                        // List views register only the "List Views" label.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListView, "List Views");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);                                                
                        #region List Views
                        // ListViews is awaited through CompareListViewsExport.
                        XlsxExporter.ListViews ListViews = new XlsxExporter.ListViews(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListViews.CompareListViewsExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.UserCustomAction:

                        // The caption "List User Customer Action" is sent to the summary page
                        // exactly as written.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.UserCustomAction, "List User Customer Action");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region User Custom Actions
                        // User custom actions are exported by the CustomActions class through
                        // CompareListUserCustomActionExport.
                        XlsxExporter.CustomActions ListUserCustomActions = new XlsxExporter.CustomActions(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListUserCustomActions.CompareListUserCustomActionExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListPermission:

                        // List permissions form a one-label report that is separate from site
                        // permissions.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListPermission, "List Permissions");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Permissions
                        // ListPermissions is awaited through CompareListPermissionExport.
                        XlsxExporter.ListPermissions ListPermissions = new XlsxExporter.ListPermissions(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListPermissions.CompareListPermissionExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    case SPTreeNodeType.ListContentWithMetaData:

                        // List content with metadata is the last single-label case.
                        this.sptreeNodedictionary.Add(SPTreeNodeType.ListContentWithMetaData, "List Content Metadata");
                        
                        this.CompareSummaryPage("Summary", this.sptreeNodedictionary, cts.Token, null);
                        #region List Content MetaData
                        // ListContentsWithmetaData is awaited through
                        // CompareListContentMetadataExport.
                        XlsxExporter.ListContentsWithmetaData ListContentsWithmetaData = new XlsxExporter.ListContentsWithmetaData(this);
                        if (indicator != null)
                        {
                            indicator.CancellationTokenSource(cts);
                        }
                        await ListContentsWithmetaData.CompareListContentMetadataExport(cts.Token);
                        #endregion
                        this.exportwithLogo();
                        if (this.indicator != null)
                        {
                            this.indicator.CloseDialog();
                        }
                        break;

                    // When no case matches, the data has already been loaded but no summary page,
                    // detail export or logo step runs, and CloseDialog is not called before the
                    // method returns.
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                // The log entry uses the same source and method tags as the per-job catch.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "CompareExcel", ex);
                if (this.indicator != null)
                {
                    this.indicator.CloseDialog();
                }
                // The bare throw keeps the original stack trace on the faulted task that callers
                // await.
                throw;
            }
        }
    }
}
