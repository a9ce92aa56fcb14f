/*
 * Loads every inventory table from the owning exporter's database into view-model sequences. It
 * then looks up a count and a summary string for each category, keyed by display names from the
 * exporter's statNameList, and passes all of them to WebApplicationMainSheets on a thread-pool
 * task while AsyncUIBlocker shows a blocking wait message. The nested class holds no state of its
 * own: the database context, name list and progress indicator all come from the XlsxExporter it
 * wraps. Failures become DataExportError with a message chosen by exception type, and cancellation
 * of the token surfaces as OperationCanceledException. The small indicator methods at the end each
 * forward a status string to the shared indicator.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.IO;
using Pelvera.SPInsight.Core;
using System.Threading;
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        private partial class WebApplicationExporter
        {
            /// <summary>
            /// Every member reads _SPInsightDB, statNameList and indicator through this reference,
            /// so this helper shares the exporter's indicator and database context.
            /// </summary>
            private XlsxExporter _exporter;

            /// <summary>
            /// No null check is made here, so a null exporter only fails when WebApplicationExport
            /// first touches _exporter.indicator.
            /// </summary>
            public WebApplicationExporter(XlsxExporter exporter)
            {
                _exporter = exporter;
            }

            /// <summary>
            /// To export web application setting to Excel
            /// </summary>
            /// <param name="statisticsdictionary">Key value pairs of statistics of web application. (Source : DescriptionPanel )</param>
            /// <param name="summarydictionary">Key value pairs of summary of web application. (Source : DescriptionPanel )</param>
            /// <param name="cts">Cancellation token.</param>
            public async Task WebApplicationExport(Dictionary<string, int?> statisticsdictionary, Dictionary<string, string> summarydictionary, CancellationToken cts)
            {
                // The database reads, the task start and the wait all sit inside this try, so any
                // failure from them reaches one of the handlers below.
                try
                {
                    // Message and Refresh run before the table reads, so the text is on screen
                    // while the tables load.
                    _exporter.indicator.Message("Generating Excel...");
                    _exporter.indicator.Refresh();
                    // ToList reads the whole table into memory at this point, but the Select after
                    // it is lazy. View models are built only when the sequence is enumerated, and
                    // built again on every enumeration. For example, enumerating objwebApplication
                    // twice creates two separate sets of WebApplicationViewModel objects from the
                    // same list.
                    IEnumerable<WebApplicationViewModel> objwebApplication = (from webApp in _exporter._SPInsightDB.WebApplications select webApp).ToList().Select(webApp => new WebApplicationViewModel(webApp));
                    IEnumerable<ContentDBViewModel> objContentDB = (from contentdb in _exporter._SPInsightDB.ContentDatabases select contentdb).ToList().Select(contentdb => new ContentDBViewModel(contentdb));
                    // FeatureViewModel is built from both the WebApplicationFeatures table here
                    // and the SiteFeatures table below. ContentTypeViewModel and FieldViewModel
                    // are likewise each built from both a site-level and a list-level table.
                    IEnumerable<FeatureViewModel> objWebApplicationFeature = (from webAppfeature in _exporter._SPInsightDB.WebApplicationFeatures select webAppfeature).ToList().Select(webAppfeature => new FeatureViewModel(webAppfeature));
                    IEnumerable<SiteCollectionViewModel> objSiteCollection = (from sitecollection in _exporter._SPInsightDB.SiteCollections select sitecollection).ToList().Select(sitecollection => new SiteCollectionViewModel(sitecollection));
                    IEnumerable<ListtemplateViewModel> objListTemplate = (from listtemplate in _exporter._SPInsightDB.ListTemplates select listtemplate).ToList().Select(listtemplate => new ListtemplateViewModel(listtemplate));
                    IEnumerable<WebtemplateViewModel> objWebTemplate = (from sitetemplate in _exporter._SPInsightDB.WebTemplates select sitetemplate).ToList().Select(sitetemplate => new WebtemplateViewModel(sitetemplate));
                    // Solutions come from the SiteCollectionSolutions table and are wrapped as
                    // SolutionViewModel.
                    IEnumerable<SolutionViewModel> objSolution = (from sitesolution in _exporter._SPInsightDB.SiteCollectionSolutions select sitesolution).ToList().Select(sitesolution => new SolutionViewModel(sitesolution));
                    IEnumerable<WebViewModel> objWeb = (from web in _exporter._SPInsightDB.Webs select web).ToList().Select(web => new WebViewModel(web));
                    IEnumerable<FeatureViewModel> objSiteFeature = (from sitefeature in _exporter._SPInsightDB.SiteFeatures select sitefeature).ToList().Select(sitefeature => new FeatureViewModel(sitefeature));
                    IEnumerable<FieldViewModel> objSiteColumn = (from sitecolumn in _exporter._SPInsightDB.SiteColumns select sitecolumn).ToList().Select(sitecolumn => new FieldViewModel(sitecolumn));
                    IEnumerable<GroupViewModel> objSiteGroup = (from sitegroup in _exporter._SPInsightDB.Groups select sitegroup).ToList().Select(group => new GroupViewModel(group));
                    IEnumerable<ContentTypeViewModel> objSiteContentType = (from sitecontenttype in _exporter._SPInsightDB.SiteContentTypes select sitecontenttype).ToList().Select(sitecontenttype => new ContentTypeViewModel(sitecontenttype));
                    IEnumerable<WebPartsViewModel> objWebPart = (from webpart in _exporter._SPInsightDB.WebParts select webpart).ToList().Select(webpart => new WebPartsViewModel(webpart));
                    IEnumerable<ListViewModel> objList = (from list in _exporter._SPInsightDB.Lists select list).ToList().Select(list => new ListViewModel(list));
                    IEnumerable<ContentTypeViewModel> objListContentType = (from listcontenttype in _exporter._SPInsightDB.ListContentTypes select listcontenttype).ToList().Select(listcontenttype => new ContentTypeViewModel(listcontenttype));
                    IEnumerable<FieldViewModel> objListColumn = (from listcolumn in _exporter._SPInsightDB.ListColumns select listcolumn).ToList().Select(listcolumn => new FieldViewModel(listcolumn));
                    IEnumerable<EventReceiverViewModel> objEventReceiver = (from eventreceiver in _exporter._SPInsightDB.EventReceivers select eventreceiver).ToList().Select(eventreceiver => new EventReceiverViewModel(eventreceiver));
                    IEnumerable<UserCustomActionViewModel> objUserCustomAction = (from usercustomer in _exporter._SPInsightDB.UserCustomActions select usercustomer).ToList().Select(usercustomer => new UserCustomActionViewModel(usercustomer));
                    // The workflow, form and view tables are read last; their order here has no
                    // effect, because only the argument order in the Task.Run call matters.
                    IEnumerable<WorkflowAssociationViewModel> objWorkflow = (from workflow in _exporter._SPInsightDB.WorkflowAssociations select workflow).ToList().Select(workflow => new WorkflowAssociationViewModel(workflow));
                    IEnumerable<ListFormViewModel> objListForm = (from listform in _exporter._SPInsightDB.ListForms select listform).ToList().Select(listform => new ListFormViewModel(listform));
                    IEnumerable<ListViewViewModel> objListView = (from listview in _exporter._SPInsightDB.ListViews select listview).ToList().Select(listview => new ListViewViewModel(listview));

                    // This second message follows the reads of all twenty-one tables, just before
                    // the count lookups start.
                    _exporter.indicator.Message("Generating Excel..");
                    _exporter.indicator.Refresh();

                    // Each of the twenty-one matchers picks out the statNameList entries whose key
                    // is one SPTreeNodeType. A matcher is what turns a node type into the display
                    // name used as the dictionary key in both input dictionaries.
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> webApplicationMatcher = m => m.Key == SPTreeNodeType.WebApplication;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> contentDatabaseMatcher = m => m.Key == SPTreeNodeType.ContentDatabase;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> featureMatcher = m => m.Key == SPTreeNodeType.WebApplicationFeature;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> siteCollectionMatcher = m => m.Key == SPTreeNodeType.SiteCollection;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> webTemplateMatcher = m => m.Key == SPTreeNodeType.SiteCollectionWebTemplate;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listTemplateMatcher = m => m.Key == SPTreeNodeType.SiteCollectionListTemplate;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> solutionMatcher = m => m.Key == SPTreeNodeType.SiteCollectionSolution;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> webMatcher = m => m.Key == SPTreeNodeType.Site;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> siteFeactureMatcher = m => m.Key == SPTreeNodeType.SiteFeature;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> siteColumnMatcher = m => m.Key == SPTreeNodeType.SiteColumn;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> groupMatcher = m => m.Key == SPTreeNodeType.Group;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> siteContentTypeMatcher = m => m.Key == SPTreeNodeType.SiteContentType;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> webPartMatcher = m => m.Key == SPTreeNodeType.WebPart;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listMatcher = m => m.Key == SPTreeNodeType.List;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listContentTypeMatcher = m => m.Key == SPTreeNodeType.ListContentType;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listColumnMatcher = m => m.Key == SPTreeNodeType.ListColumn;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> eventReceiverMatcher = m => m.Key == SPTreeNodeType.EventReciever;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listViewMatcher = m => m.Key == SPTreeNodeType.ListView;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> workflowMatcher = m => m.Key == SPTreeNodeType.WorkflowAssociation;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> userCustomActionMatcher = m => m.Key == SPTreeNodeType.UserCustomAction;
                    Func<KeyValuePair<SPTreeNodeType, string>, bool> listFormMatcher = m => m.Key == SPTreeNodeType.ListForm;

                    // statName returns the Value of the first statNameList entry accepted by the
                    // matcher, or null if none is. It is called inside the Where lambdas below, so
                    // it rescans statNameList for every dictionary entry tested until
                    // FirstOrDefault finds a match.
                    Func<Func<KeyValuePair<SPTreeNodeType, string>, bool>, string> statName = matcher => _exporter.statNameList.Where(matcher).Select(n => n.Value).FirstOrDefault();

                    // TotalItemCount is set to the number of summary entries, not to the number of
                    // rows that will be written.
                    if (_exporter.indicator != null)
                        _exporter.indicator.TotalItemCount = (summarydictionary.Count);

                    // Each count finds the statistics entry whose key equals the category's
                    // display name. FirstOrDefault yields null when no key matches, and
                    // GetValueOrDefault turns that null, or a null stored as the value, into 0.
                    // For example, a dictionary with no entry for the web application name gives
                    // intwebAppCount = 0. If statName returns null, no key can equal it, so the
                    // count is also 0.
                    int intwebAppCount = statisticsdictionary.Where(o => o.Key == statName(webApplicationMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intContentDBCount = statisticsdictionary.Where(o => o.Key == statName(contentDatabaseMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intFeatureCount = statisticsdictionary.Where(o => o.Key == statName(featureMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intSiteCollectionCount = statisticsdictionary.Where(o => o.Key == statName(siteCollectionMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intWebTmpltCount = statisticsdictionary.Where(o => o.Key == statName(webTemplateMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intLstTmpltCount = statisticsdictionary.Where(o => o.Key == statName(listTemplateMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intsolutionCount = statisticsdictionary.Where(o => o.Key == statName(solutionMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intWebCount = statisticsdictionary.Where(o => o.Key == statName(webMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intSiteFeatureCount = statisticsdictionary.Where(o => o.Key == statName(siteFeactureMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intSiteColCount = statisticsdictionary.Where(o => o.Key == statName(siteColumnMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intSiteGroupCount = statisticsdictionary.Where(o => o.Key == statName(groupMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    // Despite its name, this variable holds the count found with
                    // siteContentTypeMatcher. It is passed in the site content type position of
                    // the call below.
                    int intSiteRoleCount = statisticsdictionary.Where(o => o.Key == statName(siteContentTypeMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intWebPartCount = statisticsdictionary.Where(o => o.Key == statName(webPartMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListCount = statisticsdictionary.Where(o => o.Key == statName(listMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListContentTypeCount = statisticsdictionary.Where(o => o.Key == statName(listContentTypeMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListColumnCount = statisticsdictionary.Where(o => o.Key == statName(listColumnMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListEventReceiverCount = statisticsdictionary.Where(o => o.Key == statName(eventReceiverMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListViewCount = statisticsdictionary.Where(o => o.Key == statName(listViewMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intListWFCount = statisticsdictionary.Where(o => o.Key == statName(workflowMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    int intUserCustomActionCount = statisticsdictionary.Where(o => o.Key == statName(userCustomActionMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();
                    // The list form count is the last of the twenty-one counts and is the final
                    // argument to WebApplicationMainSheets.
                    int intListFormCount = statisticsdictionary.Where(o => o.Key == statName(listFormMatcher)).Select(o => o.Value).FirstOrDefault().GetValueOrDefault();

                    // All summary lookups sit inside the lambda, so they run on the thread-pool
                    // thread when the task starts, and the lazy view-model sequences are also
                    // enumerated there. The arguments are positional: twenty summary strings
                    // (there is none for content databases), then twenty-one sequences, then
                    // twenty-one counts. Template order is not the same across the three groups:
                    // summaries and counts put web before list, while sequences put list before
                    // web. Any change must be kept in step with WebApplicationMainSheets'
                    // parameter order. Passing cts to Task.Run only stops the task from starting
                    // if the token is already cancelled.
                    Task t = Task.Run(() => WebApplicationMainSheets(summarydictionary.Where(o => o.Key == statName(webApplicationMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(featureMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(siteCollectionMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(webTemplateMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listTemplateMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(solutionMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(webMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(siteFeactureMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(siteColumnMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(groupMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(siteContentTypeMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(webPartMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listContentTypeMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listColumnMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(eventReceiverMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listViewMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(workflowMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(userCustomActionMatcher)).Select(o => o.Value).FirstOrDefault(), summarydictionary.Where(o => o.Key == statName(listFormMatcher)).Select(o => o.Value).FirstOrDefault(), objwebApplication, objContentDB, objWebApplicationFeature, objSiteCollection, objListTemplate, objWebTemplate, objSolution, objWeb, objSiteFeature, objSiteColumn, objSiteGroup, objSiteContentType, objWebPart, objList, objListContentType, objListColumn, objEventReceiver, objListView, objWorkflow, objUserCustomAction, objListForm, intwebAppCount, intContentDBCount, intFeatureCount, intSiteCollectionCount, intWebTmpltCount, intLstTmpltCount, intsolutionCount, intWebCount, intSiteFeatureCount, intSiteColCount, intSiteGroupCount, intSiteRoleCount, intWebPartCount, intListCount, intListContentTypeCount, intListColumnCount, intListEventReceiverCount, intListViewCount, intListWFCount, intUserCustomActionCount, intListFormCount), cts);
                    // Wait(cts) blocks the calling thread until the task from RunAndBlockTask
                    // finishes or the token is cancelled. A cancelled wait throws
                    // OperationCanceledException, and a faulted task throws AggregateException.
                    // The method has no await, so the whole body runs synchronously and any
                    // exception ends up in the Task it returns.
                    AsyncUIBlocker.RunAndBlockTask(this, "Generating Excel... Please wait...", () => t).Wait(cts);

                    // A cancellation that arrives just as Wait returns normally is still turned
                    // into OperationCanceledException here.
                    if (cts.IsCancellationRequested)
                    {
                        cts.ThrowIfCancellationRequested();
                    }
                    // The task is disposed only on the normal path; every exception path leaves it
                    // undisposed.
                    t.Dispose(); //Disposes the task.
                }
                catch (OperationCanceledException)
                {
                    // The exception is rethrown only if the token itself is cancelled. An
                    // OperationCanceledException from any other source is swallowed, so the method
                    // returns normally without calling FinishProcess.
                    cts.ThrowIfCancellationRequested();
                }
                catch (AggregateException athrwEx)
                {
                    // Inner cancellations are swallowed when the token is not cancelled, and they
                    // rethrow as cancellation when it is. Any other inner exception finishes the
                    // indicator and is turned into DataExportError, as in the general handler below.
                    athrwEx.Handle(ex =>
                    {
                        // When ThrowIfCancellationRequested throws inside the predicate, Handle
                        // does not catch it. Because it is raised inside a catch block, the
                        // general Exception handler below does not catch it either, so it reaches
                        // the caller as-is.
                        if (ex is OperationCanceledException)
                        {
                            if (cts.IsCancellationRequested)
                            {
                                cts.ThrowIfCancellationRequested();
                            }
                            return true;
                        }
                        // Handle stops at the first predicate that throws. Only the first
                        // non-cancellation inner exception is reported, and FinishProcess runs
                        // once for it; later inner exceptions are never examined.
                        _exporter.indicator.FinishProcess();
                        // Both file-access exception types map to the locked-document message,
                        // matching the separate checks in the general handler.
                        if (ex is System.IO.IOException || ex is System.UnauthorizedAccessException)
                        {
                            // This DataExportError is thrown from inside a catch block, so it
                            // passes straight to the caller and is not caught again by the general
                            // handler.
                            throw (new DataExportError("Export failed and document might be locked. Close the generated document if exists and try again."));
                        }
                        else if (ex is System.OutOfMemoryException)
                        {
                            throw (new DataExportError("Export failed due to memory operations. Close the generated document if exists and try again."));
                        }
                        // Any other inner exception type gets the generic message.
                        throw (new DataExportError("Export failed. Close the generated document if exists and try again."));
                    }
                                   );
                }
                catch (Exception exc)
                {
                    // This handler receives exceptions that occur outside the awaited task, for
                    // example from the table reads or count lookups, since cancellation and
                    // AggregateException are caught above. FinishProcess runs before the error is
                    // raised.
                    _exporter.indicator.FinishProcess();
                    // IOException and UnauthorizedAccessException are checked separately but
                    // produce the same message.
                    if (exc is System.IO.IOException)
                    {
                        throw (new DataExportError("Export failed and document might be locked. Close the generated document if exists and try again."));
                    }
                    else if (exc is System.UnauthorizedAccessException)
                    {
                        throw (new DataExportError("Export failed and document might be locked. Close the generated document if exists and try again."));
                    }
                    else if (exc is System.OutOfMemoryException)
                    {
                        // OutOfMemoryException gets its own message, the same text as in the
                        // Handle branch.
                        throw (new DataExportError("Export failed due to memory operations. Close the generated document if exists and try again."));
                    }
                    // Only a message string is passed, so the caught exception's type and stack do
                    // not travel with the DataExportError.
                    throw (new DataExportError("Export failed. Close the generated document if exists and try again."));
                }
            }

            /// <summary>
            /// To set indicator status for Web application.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicator_Webapplication(string statusText)
            {
                // Only Message is called here; there is no Refresh afterwards, unlike the messages
                // set in WebApplicationExport.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for Web template.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorwebtemplate(string statusText)
            {
                // The body is the same as indicator_Webapplication: the text passed in is shown
                // unchanged, and the category in the method name does not alter it.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for list template.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorlisttemplate(string statusText)
            {
                // This also forwards the text unchanged to the shared indicator, with no Refresh.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for sitecollection.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorsitecollection(string statusText)
            {
                // This forwards statusText to the same indicator object used by the exporter, so
                // it replaces whatever message was last shown.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for feature.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorfeature(string statusText)
            {
                // This has the same single-call body as the other indicator methods.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for contentdb.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorcontentdb(string statusText)
            {
                // This also writes straight to _exporter.indicator; a null indicator would throw
                // here, as there is no guard like the one before TotalItemCount.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for site features.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorsitefeature(string statusText)
            {
                // This forwards the site feature status text unchanged.
                _exporter.indicator.Message(statusText);
            }

            /// <summary>
            /// To set indicator status for sitecoll solution.
            /// </summary>
            /// <param name="statusText">Status text.</param>
            private void indicatorsitecollsolution(string statusText)
            {
                // This forwards the solution status text unchanged; like its siblings, it calls
                // Message only.
                _exporter.indicator.Message(statusText);
            }
        }
    }
}
