/*
 * Collects SharePoint data into the collections held by dsGenerator. Generate checks which node
 * types appear as keys in _selectedSPTypes and, for each one, awaits the matching spRemAC call,
 * wraps every returned record in its view model and appends the results. Status text from each
 * call is passed on to indicator. Per-list items (content types, columns, event receivers, views,
 * workflow associations) can be fetched twice: once for each list found under the target, gated by
 * IsAllow, and again for the target itself when it is a list or library. Nothing here clears the
 * collections, so a second call adds to what the first left.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.Packaging;
using System.Threading;
using INDICATOR = Pelvera.WinMgmt.ProgressIndicator;
using POCO = Pelvera.SPInsight.Core.Models.DataModels;
using ViewModel = Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.SqlClient;
namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter:IDisposable
    {       
        /// <summary>
        /// Together with the three flags below, this flag only helps decide whether Generate enters
        /// its fetch block. If any of the four is true but _selectedSPTypes is empty, the two
        /// progress messages are posted and no data is fetched.
        /// </summary>
        public  bool SummaryTable;
        public  bool StatisticsTable;
        public  bool PermissionsDetailTable;
        public  bool PermissionsMatrixTable;
        public string ExportedFileName;
        /// <summary>
        /// Only the keys are read here; the string values are never used. It must not be null when
        /// Generate runs, because every branch calls Any on it.
        /// </summary>
        public Dictionary<SPTreeNodeType, string> _selectedSPTypes;
        /// <summary>
        /// Generate the Excel.
        /// </summary>
        /// <returns></returns>
        public async Task Generate(CancellationToken cts)
        {
            // Generate report only if any SharePoint data types have been selected to be reported.
            if (SummaryTable || StatisticsTable || PermissionsDetailTable || PermissionsMatrixTable || _selectedSPTypes.Count > 0)
            {
                // Neither dictionary is read again in the code shown.
                Dictionary<string, string> summarydictionary = new Dictionary<string, string>();
                Dictionary<string, int?> statisticsdictionary = new Dictionary<string, int?>();

                // Each fetch below is awaited in turn, so they run one after another. This order
                // sets the order of items in shared collections. For example, site content types
                // are added before list content types.
                indicator.Message(new LocalizedText("Exporting.Message.RetrievingDataFromSPEnvironment",
                    "Retrieving data from SharePoint environment.....").ToString());


                // Any with a key test is the same check as ContainsKey. Each type is fetched only
                // when its key is present.
                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteCollection))
                {
                    // The lambda sends each status string from the remote call to indicator, so
                    // progress text appears while the call is still running.
                    var SiteCollectionDatas = await spRemAC.GetSiteCollections(statusText => indicator.Message(statusText));
                    // ToList builds the whole view-model list before AddRange appends it to the
                    // collection dsGenerator already holds.
                    var SiteCollectionModels = SiteCollectionDatas.Select((Func<POCO.SiteCollection, ViewModel.SiteCollectionViewModel>)(sitecollection => new ViewModel.SiteCollectionViewModel(sitecollection))).ToList();
                    dsGenerator.SiteCollectionModels.AddRange(SiteCollectionModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteCollectionWebTemplate))
                {
                    // The null argument is passed the same way here as in the later site-scoped
                    // calls. This branch does not narrow the fetch by the selected object.
                    var WebTemplateDatas = await spRemAC.GetSiteCollectionWebTemplate(statusText => indicator.Message(statusText), null);
                    var WebTemplateModels = WebTemplateDatas.Select(webTemplate => new ViewModel.WebtemplateViewModel(webTemplate)).ToList(); ;
                    dsGenerator.WebTemplateModels.AddRange(WebTemplateModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteCollectionListTemplate))
                {
                    var ListTemplateDatas = await spRemAC.GetListTemplates(statusText => indicator.Message(statusText));
                    var ListTemplateModels = ListTemplateDatas.Select(listTemplate => new ViewModel.ListtemplateViewModel(listTemplate)).ToList(); ;
                    dsGenerator.ListTemplateModels.AddRange(ListTemplateModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteCollectionSolution))
                {
                    var SolutionDatas = await spRemAC.GetSiteSolutions(statusText => indicator.Message(statusText), null);
                    var SolutionModels = SolutionDatas.Select((Func<POCO.SiteCollectionSolution, ViewModel.SolutionViewModel>)(sitesolution => new ViewModel.SolutionViewModel(sitesolution))).ToList();
                    dsGenerator.SolutionModels.AddRange(SolutionModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.Site))
                {
                    // The scope passed is always the site-collection constant, whatever type
                    // spObject has. The two nulls leave the other filters unset.
                    var WebDatas = await spRemAC.GetWebs(statusText => indicator.Message(statusText),SPObjectType.SiteColleciton,null,null);

                    var WebModels = WebDatas.Select((Func<POCO.Web, ViewModel.WebViewModel>)(web => new ViewModel.WebViewModel(web))).ToList();
                    dsGenerator.WebModels.AddRange(WebModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteFeature))
                {
                    // Site features are wrapped as FeatureViewModel and appended, in the same way
                    // as the branches above.
                    var FeatureDatas = await spRemAC.GetSiteFeatures(statusText => indicator.Message(statusText), null);
                    var FeatureModels = FeatureDatas.Select((Func<POCO.SiteFeature, ViewModel.FeatureViewModel>)(siteFeature => new ViewModel.FeatureViewModel(siteFeature))).ToList(); ;
                    dsGenerator.FeatureModels.AddRange(FeatureModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteColumn))
                {
                    // The second callback is given the site columns but does nothing with them.
                    // Only the awaited result is used.
                    var FieldDatas = await spRemAC.GetSiteColumns(statusText => indicator.Message(statusText), sitecolumns => { }, null);
                    var FieldModels = FieldDatas.Select((Func<POCO.SiteColumn, ViewModel.FieldViewModel>)(sitecolumn => new ViewModel.FieldViewModel(sitecolumn))).ToList();
                    // FieldModels also receives list columns later, so site and list columns end
                    // up in one collection, with site columns first.
                    dsGenerator.FieldModels.AddRange(FieldModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.Group))
                {
                    // Groups are wrapped one by one in GroupViewModel and appended to GroupModels.
                    var GroupDatas = await spRemAC.GetSiteGroups(statusText => indicator.Message(statusText), null);
                    var GroupModel = GroupDatas.Select((Func<POCO.Group, ViewModel.GroupViewModel>)(group => new ViewModel.GroupViewModel(group))).ToList();
                    dsGenerator.GroupModels.AddRange(GroupModel);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.SiteContentType))
                {
                    // These site content types go into ContentTypeModels, which also collects list
                    // content types in the two list blocks below.
                    var ContentTypeDatas = await spRemAC.GetSiteContentTypes(statusText => indicator.Message(statusText), null, null);
                    var ContentTypeModels = ContentTypeDatas.Select((Func<POCO.SiteContentType, ViewModel.ContentTypeViewModel>)(contenttype => new ViewModel.ContentTypeViewModel(contenttype))).ToList();
                    dsGenerator.ContentTypeModels.AddRange(ContentTypeModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.WebPart))
                {
                    // Web parts are fetched and wrapped like the others, with no filter set by the
                    // target object.
                    var WebPartDatas = await spRemAC.GetWebParts(statusText => indicator.Message(statusText), null);
                    var WebPartModels = WebPartDatas.Select(webPart => new ViewModel.WebPartsViewModel(webPart)).ToList();
                    dsGenerator.WebPartModels.AddRange(WebPartModels);
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.List))
                {
                    // Unlike the site-level calls, this one is limited to the selected object by
                    // its type and ID. Item content is not loaded.
                    var ListDatas = await spRemAC.GetLists(statusText => indicator.Message(statusText), spObjectType: spObjectType, spobjectId: this.spObject.ID, IncludeContent: false);
                    var ListModels = ListDatas.Select((Func<POCO.List, ViewModel.ListViewModel>)(list => new ViewModel.ListViewModel(list))).ToList();
                    dsGenerator.ListModels.AddRange(ListModels);
                }

                // If any of the five per-list types is selected, the lists under the target are
                // fetched again. Each list is then visited to load its child items.
                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListContentType) || _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListColumn) || _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.EventReciever) || _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListView) || _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.WorkflowAssociation))
                {
                    var ListDatas = await spRemAC.GetLists(statusText => indicator.Message(statusText), spObjectType: this.spObjectType, spobjectId: this.spObject.ID, IncludeContent: false);
                    var ListModels = ListDatas.Select((Func<POCO.List, ViewModel.ListViewModel>)(list => new ViewModel.ListViewModel(list))).ToList();

                    // Each list makes up to five remote calls, one after another. The time taken
                    // grows with the number of lists times the number of selected per-list types.
                    foreach (var libraryUnit in ListModels)
                    {
                        // Each IsAllow key joins a prefix, the list ID and its site ID. A list
                        // with ID 42 in site s1 gives "Ctype_42_s1". The key is checked before the
                        // type test.
                        if (IsAllow("Ctype_" + libraryUnit.ID + "_" + libraryUnit.SiteId) && _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListContentType))
                        {
                            // List ID and site ID are turned into strings. ServerRelativeUrl is
                            // passed so the call can find the list.
                            IEnumerable<POCO.ListContentType> ctypes = await spRemAC.GetListContentTypes(statusText => indicator.Message(statusText), Convert.ToString(libraryUnit.ID), null, null, Convert.ToString(libraryUnit.SiteId), libraryUnit.ServerRelativeUrl);
                            var ContentTypeModels = ctypes.Select(listcontentType => new ViewModel.ContentTypeViewModel(listcontentType)).ToList();
                            dsGenerator.ContentTypeModels.AddRange(ContentTypeModels);
                        }
                        if (IsAllow("Columns_" + libraryUnit.ID + "_" + libraryUnit.SiteId) && _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListColumn))
                        {
                            // The four nulls leave the optional filters of GetListFields unset.
                            // The call is scoped only by list, site and URL.
                            IEnumerable<POCO.ListColumn> columns = await spRemAC.GetListFields(statusText => indicator.Message(statusText), Convert.ToString(libraryUnit.ID), null, null, null, null, Convert.ToString(libraryUnit.SiteId), libraryUnit.ServerRelativeUrl);
                            var ListColumnModels = columns.Select(listcolumn => new ViewModel.FieldViewModel(listcolumn)).ToList();
                            dsGenerator.FieldModels.AddRange(ListColumnModels);
                        }
                        if (IsAllow("EventReceivers_" + libraryUnit.ID + "_" + libraryUnit.SiteId) && _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.EventReciever))
                        {
                            // Unlike the other per-list calls, the list ID is passed without being
                            // converted to a string.
                            IEnumerable<POCO.EventReceiver> eventreceivers = await spRemAC.GetEventReceivers(statusText => indicator.Message(statusText), libraryUnit.ID, null, null, Convert.ToString(libraryUnit.SiteId), libraryUnit.ServerRelativeUrl);
                            var EventRecieverModels = eventreceivers.Select(eventreciever => new ViewModel.EventReceiverViewModel(eventreciever)).ToList();
                            dsGenerator.EventReceiverModels.AddRange(EventRecieverModels);
                        }
                        if (IsAllow("Views_" + libraryUnit.ID + "_" + libraryUnit.SiteId) && _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListView))
                        {
                            // Views are loaded per list only when the "Views_" key is allowed.
                            // Other per-list types do not affect this.
                            IEnumerable<POCO.ListView> listviews = await spRemAC.GetListViews(statusText => indicator.Message(statusText), Convert.ToString(libraryUnit.ID), null, null, Convert.ToString(libraryUnit.SiteId), libraryUnit.ServerRelativeUrl);
                            var ListViewModels = listviews.Select(listview => new ViewModel.ListViewViewModel(listview)).ToList();
                            dsGenerator.ListViewModels.AddRange(ListViewModels);
                        }
                        if (IsAllow("WorkflowAssociations_" + libraryUnit.ID + "_" + libraryUnit.SiteId) && _selectedSPTypes.Any(m => m.Key == SPTreeNodeType.WorkflowAssociation))
                        {
                            // Each workflow association is wrapped with an explicitly typed
                            // delegate. The result goes into WorkflowModels.
                            IEnumerable<POCO.WorkflowAssociation> WorkflowAssociations = await spRemAC.GetWorkflowAssociations(statusText => indicator.Message(statusText), Convert.ToString(libraryUnit.ID), null, null, Convert.ToString(libraryUnit.SiteId), libraryUnit.ServerRelativeUrl);
                            var WorkflowAssociationModels = WorkflowAssociations.Select((Func<POCO.WorkflowAssociation, ViewModel.WorkflowAssociationViewModel>)(workflowassociation => new ViewModel.WorkflowAssociationViewModel(workflowassociation))).ToList();
                            dsGenerator.WorkflowModels.AddRange(WorkflowAssociationModels);
                        }
                    }
                }

                // This block runs in addition to the per-list loop above. When both apply, the
                // same collections are appended to twice and no duplicates are removed here.
                if (spObject.ObjectType == SPObjectType.List || spObject.ObjectType == SPObjectType.Library)
                {
                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.List))
                    {
                        // When List is selected and the target is a list or library, this adds
                        // list rows only when the block at the top added none.
                        IEnumerable<POCO.List> ListDatas = await spRemAC.GetLists(statusText => indicator.Message(statusText), spObjectType: this.spObjectType, spobjectId: this.spObject.ID, IncludeContent: false);
                        var ListModels = ListDatas.Select(list => new ViewModel.ListViewModel(list)).ToList();
                        // If the earlier List branch returned nothing, this second fetch is what
                        // fills ListModels. Otherwise its result is thrown away.
                        if (!dsGenerator.ListModels.Any())
                            dsGenerator.ListModels.AddRange(ListModels);
                    }

                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListContentType))
                    {
                        // Here the target's own ID and parent web ID are used instead of a list
                        // found by enumeration. No IsAllow check is made.
                        IEnumerable<POCO.ListContentType> ctypes =
                                await spRemAC.GetListContentTypes(statusText => indicator.Message(statusText), this.spObject?.ID, spObject.ParentWebID);
                        var ContentTypeModels = ctypes.Select(listcontentType => new ViewModel.ContentTypeViewModel(listcontentType)).ToList();
                        dsGenerator.ContentTypeModels.AddRange(ContentTypeModels);
                    }

                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListColumn))
                    {
                        // The nulls leave the middle filters unset. The parent web ID scopes the
                        // lookup.
                        IEnumerable<POCO.ListColumn> columns = await spRemAC.GetListFields(statusText => indicator.Message(statusText), this.spObject.ID, null,null, null, null, spObject.ParentWebID);
                        var ListColumnModels = columns.Select(listcolumn => new ViewModel.FieldViewModel(listcolumn)).ToList();
                        dsGenerator.FieldModels.AddRange(ListColumnModels);
                    }

                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.EventReciever))
                    {
                        // Event receivers of the target list are added to those the loop may
                        // already have collected for it.
                        IEnumerable<POCO.EventReceiver> eventreceivers = await spRemAC.GetEventReceivers(statusText => indicator.Message(statusText), this.spObject.ID, null, null, spObject.ParentWebID);
                        var EventRecieverModels = eventreceivers.Select(eventreciever => new ViewModel.EventReceiverViewModel(eventreciever)).ToList();
                        dsGenerator.EventReceiverModels.AddRange(EventRecieverModels);
                    }

                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListView))
                    {
                        // Only the list ID is passed. No web ID or URL is given, unlike the other
                        // calls in this block.
                        IEnumerable<POCO.ListView> listviews = await spRemAC.GetListViews(statusText => indicator.Message(statusText), this.spObject.ID);
                        var ListViewModels = listviews.Select(listview => new ViewModel.ListViewViewModel(listview)).ToList();
                        dsGenerator.ListViewModels.AddRange(ListViewModels);
                    }

                    // The target's own workflow associations are appended to WorkflowModels, next
                    // to any found by the per-list loop.
                    if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.WorkflowAssociation))
                    {
                        IEnumerable<POCO.WorkflowAssociation> WorkflowAssociations =
                                      await spRemAC.GetWorkflowAssociations(statusText => indicator.Message(statusText), this.spObject.ID, null, null, spObject.ParentWebID);
                        var WorkflowAssociationModels = WorkflowAssociations.Select(workflowassociation => new ViewModel.WorkflowAssociationViewModel(workflowassociation)).ToList();
                        dsGenerator.WorkflowModels.AddRange(WorkflowAssociationModels);
                    }
                }

                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.UserCustomAction))
                {
                    //SiteCollection might have UserCustomActions
                    bool ifsitecollection = spObject.ObjectType == SPObjectType.SiteColleciton;
                    // The flag is true only when the target is a site collection and false for
                    // every other target type. The two nulls leave the other arguments unset.
                    var UserCustomActionDatas = await spRemAC.GetCustomActionForSite(statusText => indicator.Message(statusText), ifsitecollection, null,null);
                    var UserCustomActionModels = UserCustomActionDatas.Select((Func<POCO.UserCustomAction, ViewModel.UserCustomActionViewModel>)(usercustomeraction => new ViewModel.UserCustomActionViewModel(usercustomeraction))).ToList();
                    dsGenerator.UserCustomActionModels.AddRange(UserCustomActionModels);
                }

                // This branch sits outside the list or library block. It uses spObject.ID and
                // ParentWebID whatever the target type is.
                if (_selectedSPTypes.Any(m => m.Key == SPTreeNodeType.ListForm))
                {
                    IEnumerable<POCO.ListForm> listForms = await spRemAC.GetListForms(statusText => indicator.Message(statusText), this.spObject.ID, null, null, spObject.ParentWebID);
                    var ListFormModels = listForms.Select((Func<POCO.ListForm, ViewModel.ListFormViewModel>)(listform => new ViewModel.ListFormViewModel(listform))).ToList();
                    dsGenerator.ListFormModels.AddRange(ListFormModels);
                }
                // This message is posted only after every selected fetch has finished. If any
                // awaited call throws, the message is skipped and the models added up to that
                // point stay in dsGenerator.
                indicator.Message(new LocalizedText("Exporting.Message.DataRetrieved", "Data retrieved.").ToString());
            }
        }     
    }
}
