/*
 * Builds a timestamped Excel farm report from the tracking database. FarmExport first picks an
 * unused file name in the outer exporter's data directory, then on a worker thread loads one farm
 * row and writes its summary sheet. That row is chosen by a compare-session GUID, a
 * tracking-session GUID or neither. Each later section reads rows tied to that farm's
 * trackingsession_guid and hands them to a sheet method of the outer exporter, or takes a no-data
 * path when no session is in play. One summary dictionary decides session mode for every section,
 * and the token is checked between sections before the placeholder sheets are removed and the
 * workbook is saved.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class FarmReportExporter
        {
            /// <summary>
            /// This is the outer instance that supplies the data directory, the database context
            /// and every sheet-writing method used here, which a nested class may use even when
            /// they are private.
            /// </summary>
            private XlsxExporter exporter;

            /// <summary>
            /// The constructor keeps only a reference to the outer exporter, so the report uses
            /// that exporter's context and directory as they are when the export runs.
            /// </summary>
            public FarmReportExporter(XlsxExporter exporter)
            {
                this.exporter = exporter;
            }

            public async Task CompareFarmExport(CancellationToken cts)
            {
            }

            /// <summary>
            /// summarydictionary must hold a CompareSession entry, because every section reads it
            /// through the indexer, which throws KeyNotFoundException when the key is absent.
            /// CompareSessionGuid or TrackingSessionId must hold GUID text when the matching mode
            /// is chosen. The returned task completes after the file is saved, or ends with
            /// OperationCanceledException once cancellation is seen.
            /// </summary>
            public async Task FarmExport(Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // Hyphens stand in for the usual date and time separators so the stamp is legal in
                // a file name. The pattern gives a two-digit month, day and year, then the 24-hour
                // hour and minute, then the AM/PM designator, all in local time.
                string periodHourMinute = DateTime.Now.ToString("MM-dd-yy HH-mm tt");
                // The stamp only has minute resolution, so two exports within the same minute
                // produce the same base name, which the check below resolves.
                string filePath = Path.Combine(this.exporter.dataDir, string.Format("SP Farm Report {0}.xlsx", periodHourMinute));

                if (new FileInfo(filePath).Exists)
                {
                    // Numbering starts at 1, and the bare name counts as the first copy.
                    int fileCount = 1;

                    // Suffixed names are probed in turn. If 'SP Farm Report <stamp>.xlsx' and its
                    // '(1)' variant both exist, the probe for 1 finds a file and fileCount becomes
                    // 2. The '(2)' name is absent, so the loop stops.
                    while (new FileInfo(filePath.Replace(".xlsx", string.Format("({0}).xlsx", fileCount))).Exists)
                    {
                        fileCount++;
                    }

                    // The suffix goes directly before the extension with no space, giving for
                    // example 'SP Farm Report <stamp>(2).xlsx'.
                    filePath = filePath.Replace(".xlsx", string.Format("({0}).xlsx", fileCount));
                }

                // Workbook building and all database reads run on a thread-pool thread, so the
                // caller's thread is not held. Passing the token here keeps the work from starting
                // at all if cancellation was already requested.
                await Task.Run(() =>
                {
                    #region Export the data into the Excel

                    // The workbook is disposed when this block ends, whether by saving or by an
                    // exception. A cancelled export therefore never reaches SaveAs and writes no
                    // file.
                    using (XLWorkbook xLWorkbook = new XLWorkbook())
                    {
                        //Export FarmSummary
                        cts.ThrowIfCancellationRequested();
                        // farmModel stays null when no farm row matches, and the code below relies
                        // on that to switch the sections out of session mode.
                        FarmViewModel farmModel = null;
                        // Session mode is on when CompareSession is exactly the string 'True' or
                        // when a TrackingSessionId key exists, whatever its value. When both hold,
                        // the compare session wins.
                        if (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId"))
                        {
                            if (summarydictionary["CompareSession"] == "True")
                            {
                                // Every farm row for the compare session is loaded and turned into
                                // a view model in memory, and the first one is kept. If several
                                // rows match, the order the database returns them in decides which
                                // farm is reported.
                                farmModel = exporter.dockitDBContext.Farm.AsNoTracking().Where(s => s.CompareSessionGuid == new Guid(summarydictionary["CompareSessionGuid"])).ToList().Select(farm => new FarmViewModel(farm)).FirstOrDefault();
                            }
                            else
                            {
                                // This is the same selection keyed on TrackingSessionId, and it is
                                // only reached when CompareSession is not 'True'.
                                farmModel = exporter.dockitDBContext.Farm.AsNoTracking().Where(s => s.TrackingSessionId == new Guid(summarydictionary["TrackingSessionId"])).ToList().Select(farm => new FarmViewModel(farm)).FirstOrDefault();
                            }
                            // The summary sheet is written before the null check, so it receives
                            // null when no row matched the session.
                            exporter.OnessFarmSummarySheet(xLWorkbook, farmModel);
                            if (farmModel == null)
                            {
                                // No farm row matched the session, so the sections below are
                                // written as their sessionless sheets from a local copy.
                                summarydictionary = new Dictionary<string, string>(summarydictionary) { ["CompareSession"] = "False" };
                                // Both changes are needed, because either one alone keeps session
                                // mode on. With only CompareSession reset, a remaining
                                // TrackingSessionId would still send every section query to
                                // farmModel.trackingsession_guid while farmModel is null.
                                summarydictionary.Remove("TrackingSessionId");
                            }
                        }
                        else
                        {
                            // With no session, the summary uses the first farm row that the
                            // unordered query returns. The sections below then take their no-data
                            // paths whichever row this is.
                            farmModel = exporter.dockitDBContext.Farm.AsNoTracking().ToList().Select(farm => new FarmViewModel(farm)).FirstOrDefault();
                            exporter.OnessFarmSummarySheet(xLWorkbook, farmModel);
                        }

                        // Cancellation is only observed at these checks between sections. A query
                        // or sheet already under way runs to completion before the next check
                        // throws.
                        cts.ThrowIfCancellationRequested();


                        // Every later query filters on farmModel.trackingsession_guid; a session
                        // with no matching farm row is handled as having no session above.
                        // Without a session the result is null and no
                        // solution sheet is written at all, unlike the other sections, which fall
                        // back to a parameterless sheet.
                        var farmsolution = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.FarmSolution.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new SolutionViewModel(farm)).ToList() : null;
                        if (farmsolution != null)
                            exporter.OnessFarmSolutionSheet(xLWorkbook, (IEnumerable<SolutionViewModel>)farmsolution, farmModel);


                        //FarmFeatures

                        var farmfeature = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.FeatureDefinition.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new FeatureDefinitionViewModel(farm)).OrderBy(s => s.FeatureScope).ToList() : null;
                        // Features are sorted by FeatureScope in memory after loading, so rows of
                        // the same scope sit together. The data path uses FarmFeatureSheet, while
                        // the no-data path uses OnessFarmFeatureSheet.
                        if (farmfeature != null)
                            exporter.FarmFeatureSheet(xLWorkbook, (IEnumerable<FeatureDefinitionViewModel>)farmfeature, farmModel);
                        else
                            exporter.OnessFarmFeatureSheet(xLWorkbook);

                        // Server
                        var server = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.Server.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ServerViewModel(farm)).ToList() : null;
                        // From here each section follows one pattern. A non-null list goes to the
                        // overload that takes rows and farmModel, and null, meaning no session,
                        // goes to the parameterless overload. An empty list from a session with no
                        // rows therefore still takes the data overload.
                        if (server != null)
                            exporter.OnessServerSheet(xLWorkbook, (IEnumerable<ServerViewModel>)server, farmModel);
                        else
                            exporter.OnessServerSheet(xLWorkbook);

                        //Service
                        var service = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.Service.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ServiceViewModel(farm)).ToList() : null;
                        if (service != null)
                            exporter.OnessServiceSheet(xLWorkbook, (IEnumerable<ServiceViewModel>)service, farmModel);
                        else
                            exporter.OnessServiceSheet(xLWorkbook);

                        // WebApplication
                        var webapp = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.WebApplication.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new WebApplicationViewModel(farm)).ToList() : null;
                        if (webapp != null)
                            exporter.OnessWebApplicationSheet(xLWorkbook, (IEnumerable<WebApplicationViewModel>)webapp, farmModel);
                        else
                            exporter.OnessWebApplicationSheet(xLWorkbook);

                        // ContentDatabases
                        var contentdb = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.ContentDatabase.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ContentDBViewModel(farm)).ToList() : null;
                        if (contentdb != null)
                            exporter.OnessContentDBSheet(xLWorkbook, (IEnumerable<ContentDBViewModel>)contentdb, farmModel);
                        else
                            exporter.OnessContentDBSheet(xLWorkbook);

                        //WebAppFeatures
                        var webappfeature = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.WebApplicationFeature.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new FeatureViewModel(farm)).ToList() : null;
                        if (webappfeature != null)
                            exporter.OnessWebAppFeatureSheet(xLWorkbook, (IEnumerable<FeatureViewModel>)webappfeature, farmModel);
                        else
                            exporter.OnessWebAppFeatureSheet(xLWorkbook);

                        //SiteCollections
                        var sitecollection = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.SiteCollection.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new SiteCollectionViewModel(farm)).ToList() : null;
                        // Site collections use SiteCollectionSheet when there are rows but
                        // OnessSiteCollectionSheet when there is no session.
                        if (sitecollection != null)
                            exporter.SiteCollectionSheet(xLWorkbook, (IEnumerable<SiteCollectionViewModel>)sitecollection, farmModel);
                        else
                            exporter.OnessSiteCollectionSheet(xLWorkbook);

                        //Sites
                        var web = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.Web.AsNoTracking().Where(x => x.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new WebViewModel(farm)).ToList() : null;
                        // The filter reaches the session through each web's SiteCollection rather
                        // than a direct TrackingSession link. Site features, site columns, groups
                        // and site content types below match the same way.
                        if (web != null)
                            exporter.OnessWebsSheet(xLWorkbook, (IEnumerable<WebViewModel>)web, farmModel);
                        else
                            exporter.OnessWebsSheet(xLWorkbook);

                        //SiteFeatures
                        var sitefeature = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.SiteFeature.AsNoTracking().Where(x => x.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new FeatureViewModel(farm)).ToList() : null;
                        if (sitefeature != null)
                            exporter.OnessSiteFeatureSheet(xLWorkbook, (IEnumerable<FeatureViewModel>)sitefeature, farmModel);
                        else
                            exporter.OnessSiteFeatureSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();

                        cts.ThrowIfCancellationRequested();

                        //SiteColumns
                        var sitecolumn = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.SiteColumn.AsNoTracking().Where(x => x.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new FieldViewModel(farm)).ToList() : null;
                        // Site columns and the list columns further down both map to
                        // FieldViewModel, but each kind is written by its own sheet method.
                        if (sitecolumn != null)
                            exporter.OnessSiteColumnSheet(xLWorkbook, (IEnumerable<FieldViewModel>)sitecolumn, farmModel);
                        else
                            exporter.OnessSiteColumnSheet(xLWorkbook);
                        //SiteGroup
                        var sitegroup = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.Group.AsNoTracking().Where(x => x.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new GroupViewModel(farm)).ToList() : null;
                        if (sitegroup != null)
                            exporter.OnessSiteGroupSheet(xLWorkbook, (IEnumerable<GroupViewModel>)sitegroup, farmModel);
                        else
                            exporter.OnessSiteGroupSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        //SiteContent Types
                        var sitecontenttype = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.SiteContentType.AsNoTracking().Where(x => x.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ContentTypeViewModel(farm)).ToList() : null;
                        if (sitecontenttype != null)
                            exporter.OnessSiteContentTypeSheet(xLWorkbook, (IEnumerable<ContentTypeViewModel>)sitecontenttype, farmModel);
                        else
                            exporter.OnessSiteContentTypeSheet(xLWorkbook);
                        cts.ThrowIfCancellationRequested();
                        //WebParts
                        var sitewebpart = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.WebPart.AsNoTracking().Where(x => x.Web.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new WebPartsViewModel(farm)).ToList() : null;
                        // Web parts are matched to the session two hops away, first through Web
                        // and then through SiteCollection.
                        if (sitewebpart != null)
                            exporter.OnessSiteWebPartSheet(xLWorkbook, (IEnumerable<WebPartsViewModel>)sitewebpart, farmModel);
                        else
                            exporter.OnessSiteWebPartSheet(xLWorkbook);
                        cts.ThrowIfCancellationRequested();

                        //Lists
                        var list = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.List.AsNoTracking().Where(x => x.Web.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ListViewModel(farm)).ToList() : null;
                        // Lists use the same Web and SiteCollection path as web parts, so only
                        // lists in site collections of the chosen session appear.
                        if (list != null)
                            exporter.OnessListSheet(xLWorkbook, (IEnumerable<ListViewModel>)list, farmModel);
                        else
                            exporter.OnessListSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        //ListHandling
                        var listcontenttype = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.ListContentType.AsNoTracking().Where(x => x.List.Web.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ContentTypeViewModel(farm)).ToList() : null;
                        // List content types, and the list columns after them, are matched three
                        // hops away, through List, Web and SiteCollection.
                        if (listcontenttype != null)
                            exporter.OnessListContentTypeSheet(xLWorkbook, (IEnumerable<ContentTypeViewModel>)listcontenttype, farmModel);
                        else
                            exporter.OnessListContentTypeSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        var listcolumn = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.ListColumn.AsNoTracking().Where(x => x.List.Web.SiteCollection.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new FieldViewModel(farm)).ToList() : null;
                        if (listcolumn != null)
                            exporter.OnessListColumnSheet(xLWorkbook, (IEnumerable<FieldViewModel>)listcolumn, farmModel);
                        else
                            exporter.OnessListColumnSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();

                        //ListForms
                        var listform = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.ListForm.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ListFormViewModel(farm)).ToList() : null;
                        // List forms, and every section after them, filter on their own
                        // TrackingSession link again rather than through the list hierarchy.
                        if (listform != null)
                            exporter.OnessListFormSheet(xLWorkbook, (IEnumerable<ListFormViewModel>)listform, farmModel);
                        else
                            exporter.OnessListFormSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        var eventreceiver = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.EventReceiver.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new EventReceiverViewModel(farm)).ToList() : null;
                        if (eventreceiver != null)
                            exporter.OnessEventReceiverSheet(xLWorkbook, (IEnumerable<EventReceiverViewModel>)eventreceiver, farmModel);
                        else
                            exporter.OnessEventReceiverSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        var usercustomer = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.UserCustomAction.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new UserCustomActionViewModel(farm)).ToList() : null;
                        // The user custom action and list view sheets are given only the rows,
                        // unlike most other sections, which also pass farmModel.
                        if (usercustomer != null)
                            exporter.OnessUserCustomerActionSheet(xLWorkbook, (IEnumerable<UserCustomActionViewModel>)usercustomer);
                        else
                            exporter.OnessUserCustomerActionSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        var listview = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.ListView.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new ListViewViewModel(farm)).ToList() : null;
                        if (listview != null)
                            exporter.OnessListViewSheet(xLWorkbook, (IEnumerable<ListViewViewModel>)listview);
                        else
                            exporter.OnessListViewSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();
                        var workflow = (summarydictionary["CompareSession"] == "True" || summarydictionary.ContainsKey("TrackingSessionId")) ? exporter.dockitDBContext.WorkflowAssociation.AsNoTracking().Where(x => x.TrackingSession.trackingsession_guid == farmModel.trackingsession_guid).ToList().Select(farm => new WorkflowAssociationViewModel(farm)).ToList() : null;
                        // Workflow associations are the last data section, and only one more
                        // cancellation check separates them from the sheet removal and the save.
                        if (workflow != null)
                            exporter.OnessWorkFlowSheet(xLWorkbook, (IEnumerable<WorkflowAssociationViewModel>)workflow, farmModel);
                        else
                            exporter.OnessWorkFlowSheet(xLWorkbook);

                        cts.ThrowIfCancellationRequested();

                        // delete the blank sheet

                        xLWorkbook.Worksheets.Delete("dummy");
                        // Removal happens after every section sheet is in place. The save that
                        // follows writes to the path chosen before the worker started, so
                        // cancellation at any earlier check means the file is never written.
                        xLWorkbook.Worksheets.Delete("dummy2");
                        // Save the file
                        xLWorkbook.SaveAs(filePath);

                    }

                    #endregion
                }, cts);
            }
        }
    }
}
