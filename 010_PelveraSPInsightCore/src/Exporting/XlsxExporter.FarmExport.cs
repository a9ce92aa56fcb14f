/*
 * Builds one Excel export for a node of a scanned SharePoint farm tree, chosen by _nodeType, from
 * rows stored under the current jobId. It opens a SharePointContext, loads the job to get its name
 * and type, reads the task settings and history start date, and fills the shared
 * sptreeNodedictionary with display labels. Most node types then pass a summary of the source URL,
 * user, start time and versions through AddSummaryDictionary to a per-type exporter built with
 * this instance, usually followed by a hyperlink step. The report node types instead project job
 * rows into view models for CreateExcelDocument. Every handled case ends with exportwithLogo and
 * closes the progress indicator when one is set, and both catch blocks log the error and close it
 * as well.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;

using ParameterExpression = System.Linq.Expressions.ParameterExpression;
using Expression = System.Linq.Expressions.Expression;
using System.ComponentModel;
using System.Threading;
using Task = System.Threading.Tasks.Task;
using System.Data.Entity;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Linq.Expressions;
using VDataTable = System.Data.DataTable;
using VWindow = System.Windows;
using System.Windows;
using System.Windows.Forms;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.VariantTypes;
using Form = System.Windows.Forms.Form;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        #region Export for Farm
        /// <summary>
        /// The body sits inside two try blocks whose catches log and close the indicator without
        /// rethrowing, so a caller awaiting this task sees it finish normally whether or not a
        /// sheet was written. The steps run in a fixed order: connection and job lookup, then
        /// settings and start date, then the label map, then at most one switch case chosen by
        /// _nodeType.
        /// </summary>
        public async Task FarmExport()
        {
            try
            {
                // One source is created per call, and it is local, so only code inside this method
                // holds it. Every exporter invoked in the switch receives this same token.
                var cts = new CancellationTokenSource();

                // Only an exact empty string triggers the lookup through DBConnectionString, and a
                // value already set on the instance is reused as it is. A null value is not equal
                // to "", so it is passed on unchanged to the context constructor.
                if (this.connectionString == "")
                    this.connectionString = new DBConnectionString().GetConnectionString();
                // The context is stored in the sp field rather than a local, so every query later
                // in this method, including the report cases, goes through this same context.
                sp = new SharePointContext(connectionString);
                // ToList loads every job row into memory before List.Find picks the first whose
                // JobId equals jobId. Find yields null when no row matches, so job.JobName on the
                // next line throws. The outer catch then logs it and closes the dialog, and no
                // summary or sheet is produced.
                var job = sp.Jobs.AsNoTracking().ToList().Find(s => s.JobId == jobId);
                // The job's name and type are turned into strings because
                // TaskSettings.CreateInstance, the TaskHistoryBase constructor and ReadDate all
                // take this same pair of strings.
                var jobname = job.JobName.ToString();
                var jobType = job.JobType.ToString();
                var settings = TaskSettings.CreateInstance(jobname, jobType);
                var th_base = new TaskHistoryBase(jobname, jobType);
                // startDate is read from the task history for this job name and type. Its default
                // ToString text becomes the Time value in every summary built below.
                var startDate = th_base.ReadDate(jobname, jobType);
                // key and value are parallel lists, and each case appends labels and values in the
                // same order, so the n-th key and the n-th value describe the same fact. For
                // example, key[0] is "URL" and value[0] is settings.SourceSite.URL.
                List<string> key = new List<string>();
                List<string> value = new List<string>();
                // colName and CNTVal are never filled in this method. Their only use is in the
                // FarmSolution case, which hands both to AddStatisticsDictionary with zero
                // entries.
                List<string> colName = new List<string>();
                List<int?> CNTVal = new List<int?>();

                // The labels are written into the instance field before the switch runs. Two pairs
                // of node types share a label: SiteCollectionWebTemplate and SiteTemplates both
                // map to Site Templates, and SiteCollectionListTemplate and ListTemplates both map
                // to List Templates.
                sptreeNodedictionary.Add(SPTreeNodeType.Farm, "Farm");
                sptreeNodedictionary.Add(SPTreeNodeType.FeatureDefinition, "Feature Definitions");
                sptreeNodedictionary.Add(SPTreeNodeType.Server, "Servers");
                sptreeNodedictionary.Add(SPTreeNodeType.Service, "Services");
                sptreeNodedictionary.Add(SPTreeNodeType.FarmSolution, "Farm Solutions");
                sptreeNodedictionary.Add(SPTreeNodeType.WebApplication, "Web Applications");
                sptreeNodedictionary.Add(SPTreeNodeType.ContentDatabase, "Content DataBases");
                sptreeNodedictionary.Add(SPTreeNodeType.WebApplicationFeature, "Web Application Features");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteCollection, "Site Collections");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteCollectionWebTemplate, "Site Templates");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteCollectionListTemplate, "List Templates");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteCollectionSolution, "Site Solutions");
                sptreeNodedictionary.Add(SPTreeNodeType.Site, "Sites");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteFeature, "Site Features");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteColumn, "Site Columns");
                sptreeNodedictionary.Add(SPTreeNodeType.Group, "Groups");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteContentType, "Site Content Types");
                sptreeNodedictionary.Add(SPTreeNodeType.List, "Lists and Libraries");
                sptreeNodedictionary.Add(SPTreeNodeType.ListContentType, "List Content Types");
                sptreeNodedictionary.Add(SPTreeNodeType.ListColumn, "List Columns");
                sptreeNodedictionary.Add(SPTreeNodeType.EventReciever, "List Event Recievers");
                sptreeNodedictionary.Add(SPTreeNodeType.ListView, "List Views");
                sptreeNodedictionary.Add(SPTreeNodeType.WorkflowAssociation, "List Workflow Association");
                sptreeNodedictionary.Add(SPTreeNodeType.UserCustomAction, "List User Customer Action");
                sptreeNodedictionary.Add(SPTreeNodeType.ListForm, "List Forms");
                sptreeNodedictionary.Add(SPTreeNodeType.WebPart, "Web Parts");
                sptreeNodedictionary.Add(SPTreeNodeType.SiteTemplates, "Site Templates");
                sptreeNodedictionary.Add(SPTreeNodeType.ListTemplates, "List Templates");
                sptreeNodedictionary.Add(SPTreeNodeType.User, "Users");
                sptreeNodedictionary.Add(SPTreeNodeType.SitePermissions, "Site Permissions");
                sptreeNodedictionary.Add(SPTreeNodeType.SitePermissionLevel, "Site Permission Levels");
                sptreeNodedictionary.Add(SPTreeNodeType.ListPermission, "List Permissions");
                sptreeNodedictionary.Add(SPTreeNodeType.ListContentWithMetaData, "List Content MetaData");
                // This inner try separates the two kinds of failure. Failures inside the switch
                // reach the inner catch, which tags the log entry with Switch. Setup failures
                // above it go to the outer catch instead.
                try
                {
                    // Node types without a case here, such as User, SitePermissionLevel,
                    // ListPermission, ListContentWithMetaData, SiteCollectionListTemplate or
                    // SiteCollectionSolution, produce no sheet and no logo step, and this method
                    // makes no CloseDialog call for them.
                    switch (_nodeType)
                    {
                        // This is the only case whose summary has six entries, because the farm
                        // row's Name is added as Farm Name. Unlike most of the other exporter
                        // cases, no statistics dictionary is passed and no hyperlink step follows.
                        case SPTreeNodeType.Farm:
                            // FirstOrDefault returns null when no farm row has this jobId.
                            // farmNode.Name then throws, nothing is exported, and the catch below
                            // closes the dialog.
                            var farmNode = sp.Farms.AsNoTracking().FirstOrDefault(m => m.JobId == jobId);
                            key.Add("URL");
                            key.Add("Farm Name");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            // Values are appended in the same order as the six keys above: URL,
                            // Farm Name, User, Time, Tool Version, Full Version. Position five
                            // therefore pairs Tool Version with Product.Version, and position six
                            // pairs Full Version with the server version from settings.
                            value.Add(settings.SourceSite.URL);
                            value.Add(farmNode.Name);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            // Builds the summary from the two parallel lists. It must run before
                            // the exporter call, because summarydictionary is the argument the
                            // exporter receives next.
                            AddSummaryDictionary(key, value);
                            FarmSummaryExporter export = new FarmSummaryExporter(this);
                            // The call is awaited, so the logo step and CloseDialog run only after
                            // the farm summary export has completed.
                            await export.FarmExport(summarydictionary, cts.Token);
                            // The logo step comes after the data export in every case. If the
                            // exporter throws, this step is skipped and the inner catch closes the
                            // dialog instead.
                            exportwithLogo();
                            // The null check lets the export run when no progress indicator has
                            // been set on the instance.
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // From this case on, the summary has five entries: the same as the Farm
                        // case without Farm Name, with keys and values still appended in matching
                        // order.
                        case SPTreeNodeType.FeatureDefinition:
                            var definitionNode = sp.Farms.AsNoTracking().FirstOrDefault(m => m.JobId == jobId);
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            FeatureDefinitionExporter featuredefinition = new FeatureDefinitionExporter(this);
                            // When IsContainer is true, the exporter gets statisticsdictionary and
                            // the feature-definition hyperlink step runs afterwards. When it is
                            // false, null is passed for statistics and no hyperlinks are added.
                            if (IsContainer)
                            {
                                await featuredefinition.FeatureDefintionExport(statisticsdictionary, summarydictionary, cts.Token);
                                // The hyperlink step runs only after the awaited export has
                                // returned, so it follows the exporter's work rather than
                                // overlapping it.
                                FeatureDefinitionsHyperLinks();
                            }
                            else
                                await featuredefinition.FeatureDefintionExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // This case has the same shape as FeatureDefinition: five summary entries,
                        // then the IsContainer choice between statistics plus ServersHyperLinks or
                        // null statistics alone. The ServerExport calls are awaited.
                        case SPTreeNodeType.Server:
                            var serverNode = sp.Farms.AsNoTracking().FirstOrDefault(m => m.JobId == jobId);
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ServerExporter server = new ServerExporter(this);
                            if (IsContainer)
                            {
                                await server.ServerExport(statisticsdictionary, summarydictionary, cts.Token);
                                ServersHyperLinks();
                            }
                            else
                                await server.ServerExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // This case is built like the Server case: five summary entries, then
                        // ServiceExporter with statistics and ServicesHyperLinks for a container
                        // node, or with null statistics otherwise.
                        case SPTreeNodeType.Service:
                            var serviceNode = sp.Farms.AsNoTracking().FirstOrDefault(m => m.JobId == jobId);
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ServiceExporter services = new ServiceExporter(this);
                            if (IsContainer)
                            {
                                services.ServiceExport(statisticsdictionary, summarydictionary, cts.Token);
                                ServicesHyperLinks();
                            }
                            else
                                services.ServiceExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // This case follows the same IsContainer split as the cases above, but it
                        // also adds a statistics step before the exporter is created.
                        case SPTreeNodeType.FarmSolution:
                            var solutionNode = sp.Farms.AsNoTracking().FirstOrDefault(m => m.JobId == jobId);
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            // This is the only call to AddStatisticsDictionary in the method.
                            // colName and CNTVal are both still empty here, so it receives two
                            // zero-length lists.
                            AddStatisticsDictionary(colName, CNTVal);
                            FarmSolutionExporter farmsolution = new FarmSolutionExporter(this);
                            if (IsContainer)
                            {
                                farmsolution.FarmSolutionExport(statisticsdictionary, summarydictionary, cts.Token);
                                FarmSolutionsHyperLinks();
                            }
                            else
                                farmsolution.FarmSolutionExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // This case has no IsContainer check: statisticsdictionary is always
                        // passed and WebApplicationHyperLinks always runs, whatever kind of node
                        // was selected.
                        case SPTreeNodeType.WebApplication:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            WebApplicationExporter webapplication = new WebApplicationExporter(this);
                            webapplication.WebApplicationExport(statisticsdictionary, summarydictionary, cts.Token);
                            WebApplicationHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Like WebApplication, this case passes statisticsdictionary
                        // unconditionally and always adds the content-database hyperlinks after
                        // the export.
                        case SPTreeNodeType.ContentDatabase:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ContentDatabaseExporter contentdb = new ContentDatabaseExporter(this);

                            contentdb.ContentDataBaseExport(statisticsdictionary, summarydictionary, cts.Token);
                            ContentDataBasesHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // This case passes statistics unconditionally.
                        // WebApplicationFeaturesHyperLinks runs after every export of this node
                        // type.
                        case SPTreeNodeType.WebApplicationFeature:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            WebApplicationFeatureExporter webappFeature = new WebApplicationFeatureExporter(this);
                            webappFeature.WebApplicationFeatureExport(statisticsdictionary, summarydictionary, cts.Token);
                            WebApplicationFeaturesHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Site collections take the unconditional path, with the five-entry
                        // summary, statisticsdictionary, and then SiteCollectionHyperLinks.
                        case SPTreeNodeType.SiteCollection:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteCollectionExporter sitecollection = new SiteCollectionExporter(this);
                            sitecollection.SiteCollectionExport(statisticsdictionary, summarydictionary, cts.Token);
                            SiteCollectionHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // The label map calls this node Site Templates, and this case runs
                        // SiteTemplateExporter with the five-entry summary and the usual
                        // IsContainer split. The separate SiteTemplates node type further down
                        // instead produces a report from AllSiteTemplates.
                        case SPTreeNodeType.SiteCollectionWebTemplate:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteTemplateExporter webTemplate = new SiteTemplateExporter(this);
                            if (IsContainer)
                            {
                                webTemplate.SiteTemplateExport(statisticsdictionary, summarydictionary, cts.Token);
                                WebTemplatesHyperLinks();
                            }
                            else
                                webTemplate.SiteTemplateExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Sites take the unconditional path: statisticsdictionary is always passed
                        // and SitesHyperLinks always follows.
                        case SPTreeNodeType.Site:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteExporter sites = new SiteExporter(this);
                            sites.SiteExport(statisticsdictionary, summarydictionary, cts.Token);
                            SitesHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Here the exporter is constructed before the summary is built.
                        // AddSummaryDictionary still runs before SubSiteExport is handed
                        // summarydictionary, so the order that matters is kept.
                        case SPTreeNodeType.SubSite:
                            SubSiteExporter subsite = new SubSiteExporter(this);
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            subsite.SubSiteExport(statisticsdictionary, summarydictionary, cts.Token);
                            SubSitesHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Site features follow the IsContainer split. With a container node,
                        // statistics are passed and SiteFeaturesHyperLinks runs; otherwise null
                        // statistics are passed and no links are added.
                        case SPTreeNodeType.SiteFeature:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteFeatureExporter sitefeatures = new SiteFeatureExporter(this);

                            if (IsContainer)
                            {
                                sitefeatures.SiteFeaturesExport(statisticsdictionary, summarydictionary, cts.Token);
                                SiteFeaturesHyperLinks();
                            }
                            else
                                sitefeatures.SiteFeaturesExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Site columns follow the same IsContainer split, using
                        // SiteColumnsHyperLinks for the container path.
                        case SPTreeNodeType.SiteColumn:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteColumnExporter sitecolumn = new SiteColumnExporter(this);
                            if (IsContainer)
                            {
                                sitecolumn.SiteColumnsExport(statisticsdictionary, summarydictionary, cts.Token);
                                SiteColumnsHyperLinks();
                            }
                            else
                                sitecolumn.SiteColumnsExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Groups follow the IsContainer split. GroupsHyperLinks is added only when
                        // statistics were passed.
                        case SPTreeNodeType.Group:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            GroupExporter groups = new GroupExporter(this);
                            if (IsContainer)
                            {
                                groups.GroupsExport(statisticsdictionary, summarydictionary, cts.Token);
                                GroupsHyperLinks();
                            }
                            else
                                groups.GroupsExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // The exporter variable here is named v. It follows the same IsContainer
                        // split as the other container-aware cases, with
                        // SiteContentTypesHyperLinks on the container path.
                        case SPTreeNodeType.SiteContentType:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            SiteContentTypeExporter v = new SiteContentTypeExporter(this);
                            if (IsContainer)
                            {
                                v.SiteContentTypesExport(statisticsdictionary, summarydictionary, cts.Token);
                                SiteContentTypesHyperLinks();
                            }
                            else
                                v.SiteContentTypesExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Web parts follow the IsContainer split, with WebPartsHyperLinks only
                        // after a container export.
                        case SPTreeNodeType.WebPart:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            WebPartExporter webparts = new WebPartExporter(this);
                            if (IsContainer)
                            {
                                webparts.WebPartsExport(statisticsdictionary, summarydictionary, cts.Token);
                                WebPartsHyperLinks();
                            }
                            else
                                webparts.WebPartsExport(null, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Lists take the unconditional path: statisticsdictionary is always passed
                        // and ListsHyperLinks always runs.
                        case SPTreeNodeType.List:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListExporter lists = new ListExporter(this);
                            lists.ListExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // List content types pass statistics unconditionally and always add
                        // ListContentTypesHyperLinks afterwards.
                        case SPTreeNodeType.ListContentType:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListContentTypeExporter listcontenttype = new ListContentTypeExporter(this);
                            listcontenttype.ListContentTypesExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListContentTypesHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // List columns pass statistics unconditionally and always add
                        // ListColumnsHyperLinks afterwards.
                        case SPTreeNodeType.ListColumn:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListColumnExporter columns = new ListColumnExporter(this);
                            columns.ListColumnsExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListColumnsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // Unlike its neighbours, this case has no hyperlink step. The exporter's
                        // sheet is followed directly by the logo step and the dialog close.
                        case SPTreeNodeType.EventReciever:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListEventReceiverExporter recievers = new ListEventReceiverExporter(this);
                            recievers.ListEventRecieversExport(statisticsdictionary, summarydictionary, cts.Token);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // List views pass statistics unconditionally and always add
                        // ListViewsHyperLinks afterwards.
                        case SPTreeNodeType.ListView:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListViewExporter views = new ListViewExporter(this);
                            views.ListViewsExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListViewsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        // List forms pass statistics unconditionally and always add
                        // ListFormsHyperLinks afterwards.
                        case SPTreeNodeType.ListForm:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListFormExporter forms = new ListFormExporter(this);
                            forms.ListFormsExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListFormsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.UserCustomAction:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListFormExporter userCustomacts = new ListFormExporter(this);
                            userCustomacts.ListFormsExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListFormsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.WorkflowAssociation:
                            key.Add("URL");
                            key.Add("User");
                            key.Add("Time");
                            key.Add("Tool Version");
                            key.Add("Full Version");
                            value.Add(settings.SourceSite.URL);
                            value.Add(settings.SourceSite.DomainUserName);
                            value.Add(startDate.ToString());
                            value.Add(Product.Version);
                            value.Add(settings.SourceSite.ServerFullVersion);
                            AddSummaryDictionary(key, value);
                            ListFormExporter WFAS = new ListFormExporter(this);
                            WFAS.ListFormsExport(statisticsdictionary, summarydictionary, cts.Token);
                            ListFormsHyperLinks();
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.SiteColumnsInEachSiteCollection:
                            // The report cases build no summary. Where filters rows by jobId in
                            // the database, then AsEnumerable switches to in-memory LINQ. This
                            // lets the projection, including the
                            // StringUtilities.TrimmAfterSpecifiedLength call that the database
                            // provider cannot translate, run on each row in .NET.
                            var sitecolumninEachsitecollection = (from s in sp.SiteColumns.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // ?? "" turns null text fields into empty strings, so a column without
                            // a Description gets empty Description and TrimmedDescription cells.
                            // The ?? after TrimmAfterSpecifiedLength covers a null result from
                            // that call.
                            IEnumerable<FieldViewModel> searchresults5 = from m in sitecolumninEachsitecollection select new FieldViewModel() { Title = (m.Title) ?? "", Description = (m.Description) ?? "", TrimmedDescription = StringUtilities.TrimmAfterSpecifiedLength(m.Description) ?? "", Type = (m.Type) ?? "", Group = (m.Group) ?? "", StaticName = (m.StaticName) ?? "", SiteCollection = m.SiteCollection.URL };
                            // The projected sequence is lazy, so the database query runs only when
                            // CreateExcelDocument enumerates it. Any query failure therefore
                            // surfaces inside this try and reaches the inner catch.
                            CreateExcelDocument("All Site Columns", searchresults5);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.WebPartsInAllSite:
                            var webpartinallsites = (from s in sp.WebParts.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Unlike the column reports, these fields are copied without ?? so
                            // null values pass through to the view model. The owning site's URL is
                            // stored in the SiteColumn property.
                            IEnumerable<WebPartsViewModel> searchresults4 = from m in webpartinallsites select new WebPartsViewModel() { WebPartType = m.WebPartType, WebPartGroup = m.WebPartGroup, WebPartXML = m.WebPartXML, WebPartXAMl = m.WebPartXAMl, SiteColumn = m.Site.URL };
                            CreateExcelDocument(" All Web Parts", searchresults4);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.SitePages:
                            var sitePageinallsites = (from s in sp.SitePages.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Only four page fields are projected, and no site or site collection
                            // URL is attached to the rows.
                            IEnumerable<SitePagesViewModel> searchresults6 = from m in sitePageinallsites select new SitePagesViewModel() { Name = m.Name, PublishingPageLayout = m.PublishingPageLayout, Title = m.Title, ContentType = m.ContentType };
                            CreateExcelDocument("All Site Pages", searchresults6);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.ListColumnsInAllSite:
                            var columninallsites = (from s in sp.ListColumns.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Each list column reaches its list, that list's site, and the site's
                            // collection through navigation properties. This gives the List, Site
                            // and SiteCollection columns next to the field data, with the same ??
                            // "" handling as the site column report.
                            IEnumerable<FieldViewModel> searchresults2 = from p in columninallsites select new FieldViewModel() { Title = (p.Title) ?? "", Description = (p.Description) ?? "", TrimmedDescription = StringUtilities.TrimmAfterSpecifiedLength(p.Description) ?? "", Type = (p.Type) ?? "", Group = (p.Group) ?? "", StaticName = (p.StaticName) ?? "", SiteCollection = p.List.Site.SiteCollection.URL, List = p.List.Title, Site = p.List.Site.URL };
                            CreateExcelDocument("All List Columns", searchresults2);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.ListTemplates:
                            var listTemplate = (from s in sp.AllListTemplates.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // List templates keep only Title and Description, copied as stored,
                            // with no site or collection context.
                            IEnumerable<AllListTemplateViewModel> searchresults3 = from p in listTemplate select new AllListTemplateViewModel() { Title = p.Title, Description = p.Description };
                            CreateExcelDocument("All List Templates", searchresults3);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.SiteTemplates:
                            var siteTemplate = (from s in sp.AllSiteTemplates.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // This report mirrors the list template report, but it reads the
                            // AllSiteTemplates table.
                            IEnumerable<AllSiteTemplateViewModel> searchresults7 = from p in siteTemplate select new AllSiteTemplateViewModel() { Title = p.Title, Description = p.Description };
                            CreateExcelDocument("All Site Templates", searchresults7);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.AllLists:
                            var lists1 = (from s in sp.Lists.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // ParentList holds BaseTemplateID converted to text, and RootFolder
                            // holds the root folder's URL. Site and SiteCollection are flattened
                            // to their URLs.
                            IEnumerable<ListViewModel> searchresults = from p in lists1 select new ListViewModel() { Title = p.Title, Description = p.Description, Url = p.Url, Site = p.Site.URL, SiteCollection = p.Site.SiteCollection.URL, ParentList = p.BaseTemplateID.ToString(), RootFolder = p.RootFolder.URL };
                            CreateExcelDocument("All Lists", searchresults);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.AllSites:
                            var allSites = (from s in sp.Webs.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Created and Modified are copied as stored. Each site row is linked
                            // to its collection's URL.
                            IEnumerable<WebViewModel> searchresults1 = from p in allSites select new WebViewModel() { Title = p.Title, Url = p.URL, Created = p.Created, Modified = p.Modified, SiteCollection = p.SiteCollection.URL };
                            CreateExcelDocument("All Sites", searchresults1);
                            exportwithLogo();
                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.SitePermissions:
                            var sitepermissions = (from s in sp.SitePermissions.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Type is converted with ToString, so the sheet shows its text form
                            // rather than the stored value.
                            IEnumerable<SitePermissionViewModel> searchresults8 = from p in sitepermissions select new SitePermissionViewModel() { Name = p.Name, Description = p.Description, URL = p.URL, Type = p.Type.ToString() };
                            CreateExcelDocument("Site Permissions", searchresults8);
                            exportwithLogo();

                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.WorkflowsConfigured:
                            var workflows = (from s in sp.Workflows.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // TrimmedDescription is taken from the stored workflow row, not
                            // computed with TrimmAfterSpecifiedLength as in the column reports.
                            IEnumerable<WorkflowViewModel> searchresults9 = from p in workflows select new WorkflowViewModel() { Name = p.Name, Type = p.Type, Description = p.Description, URL = p.URL, TrimmedDescription = p.TrimmedDescription, SiteCollection = p.SiteCollection.URL, Site = p.Site.URL };
                            CreateExcelDocument("Workflows", searchresults9);
                            exportwithLogo();

                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                        case SPTreeNodeType.SiteContentTypeReport:
                            var contentType = (from s in sp.SiteContentTypeReport.AsNoTracking().Where(s => s.JobId == jobId) select s).AsEnumerable();
                            // Count, DocumentTemplate and SchemaXmlContentTypeAndList are copied
                            // from the stored report rows, and only Site is flattened to its URL.
                            IEnumerable<ContentTypeReportViewModel> searchresults10 = from p in contentType select new ContentTypeReportViewModel() { ReportName = p.ReportName, Name = p.Name, Description = p.Description, DocumentTemplate = p.DocumentTemplate, Count = p.Count, ContentType = p.ContentType, SchemaXmlContentTypeAndList = p.SchemaXmlContentTypeAndList, Site = p.Site.URL };


                            // As in the other report cases, the query behind searchresults10 runs
                            // when this call enumerates it.
                            CreateExcelDocument("Site Content Type", searchresults10);

                            exportwithLogo();

                            if (indicator != null)
                                indicator.CloseDialog();
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // This catch ends the export without running exportwithLogo. A failure inside
                    // the switch still closes the progress dialog.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "ExportExcel", new object[] { "Switch", ex });
                    if (indicator != null)
                        indicator.CloseDialog();
                }
            }
            catch (Exception ex)
            {
                // This catch is reached when setup before the switch fails, for example a missing
                // job row or a context that cannot be created. The exception object is logged
                // directly, without the Switch tag that the inner catch adds.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("xlsxExporter", "ExportExcel", ex);
                if (indicator != null)
                    indicator.CloseDialog();
            }
        }
        #endregion

    }
}
