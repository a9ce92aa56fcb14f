/*
 * Fills the comparison detail view for one group of compared items. The first entry's Type code
 * picks a switch branch. Most branches look up each entry's stored record by UniqueId, wrap the
 * records in a view-model type and pass them to BindData with a string that differs by kind, then
 * pass the original entries to a second BindData overload. Records are collected in entry order,
 * and an empty placeholder stands in for any entry without a stored record, so the typed list has
 * one element per entry. The Lists/Items branch (39) instead builds a DataTable from item
 * metadata, adds the parent list's fields read from each item's XML, records which fields differ
 * between the first two items, and binds a transposed table straight to ContainerDetailsGridView.
 * Exceptions are written to the error log and are not passed on to the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Animation;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using System.Data.Entity;
using System.Xml;
using System.Xml.XPath;

namespace  Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for TreeListView.xaml
    /// </summary>
    public partial class TreeListView : UserControl
    {
            /// <summary>
            /// Only the first entry's Type picks the branch, so every entry is looked up in that
            /// kind's set, whatever its own Type. Results are positional: the nth view model, or
            /// the nth DataTable row in the Lists/Items branch, belongs to the nth entry of list.
            /// </summary>
            private void ShowData(List<ComparisonDetails> list)
            {
                // Any failure in the branches below that is not caught inside them is logged under
                // the tag "ShowData", including an empty list, a failed query or a BindData error.
                // The method returns normally afterwards, so a caller cannot tell from it that
                // binding did not happen.
                try
                {
                    // An empty list throws ArgumentOutOfRangeException at list[0], which the outer
                    // catch logs. The enum value is cast to int so the labels can be plain
                    // numbers; for example, an entry whose Type converts to 16 runs the List
                    // branch.
                    int listIndex = (int)list[0].Type;
                    // Codes with no label, such as 11, 25, 27 to 29, 32, 33, 37, 40, 42, 43,
                    // negative codes or anything above 44, match no section. There is no default,
                    // so the method returns without binding anything and the view keeps what it
                    // showed before.
                    switch (listIndex)
                    {
                        
                        // This branch and most of the ones below follow the same steps: look up
                        // each entry, substitute an empty entity when nothing matches, project to
                        // a view model, then call BindData twice, typed list first and raw entries
                        // second.
                        case 0:
                            //FARM

                            List<Farm> farms = new List<Farm>();
                            
                            // The loop runs in list order, so farms[i] comes from list[i].
                            foreach (ComparisonDetails compDetail in list)
                            {
                                // AsNoTracking returns entities that are not tracked for changes,
                                // which is enough for read-only display. Each entry costs its own
                                // query, so a list of n entries makes n round trips.
                                Farm farm = db.Farms.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                // A UniqueId with no stored farm still needs a slot so that
                                // positions stay aligned with list.
                                if (farm == null)
                                {
                                    // The placeholder holds only the defaults its constructor
                                    // sets, and FarmViewModel is built from those defaults like
                                    // any other row.
                                    farm = new Farm();
                                }
                                farms.Add(farm);
                                
                            }


                            // The lambda parameter farm is a separate variable from the loop local
                            // of the same name, whose scope ended with the foreach braces.
                            List<FarmViewModel> farmViewModel = farms.Select(farm => new FarmViewModel(farm)).ToList();
                            // Typed call first. The string varies by kind: "Name" here, and
                            // elsewhere "Display name", "Type name", "Title", "url", "Url" and
                            // others. Each branch passes its own literal exactly as written.
                            BindData(farmViewModel, "Name");
                            // The second overload gets the untouched comparison entries, including
                            // any differences they carry. Every branch that binds makes this call
                            // after its typed call.
                            BindData(list);
                            // C# does not allow control to fall through into the next label, so
                            // each section must end with break.
                            break;
                        
                        // Declarations made directly in a case section share the scope of the
                        // whole switch block. That is why each branch's list and view-model
                        // variables need names no other branch uses; loop locals sit inside
                        // foreach braces and may repeat.
                        case 1:
                            //FeatureDefinition
                            List<FeatureDefinition> featureDef = new List<FeatureDefinition>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                // FeatureDef and the list featureDef differ only in case, which C#
                                // treats as two distinct variables.
                                FeatureDefinition FeatureDef = db.FeatureDefinitions.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (FeatureDef == null)
                                {
                                    FeatureDef = new FeatureDefinition();
                                }
                                featureDef.Add(FeatureDef);

                            }

                            List<FeatureDefinitionViewModel> featureDefnViewModel = featureDef.Select(feature => new FeatureDefinitionViewModel(feature)).ToList();
                            // Feature definitions are bound with "Display name" rather than
                            // "Name".
                            BindData(featureDefnViewModel, "Display name");
                            BindData(list);
                            break;

                        // Server records follow the same lookup-and-placeholder pattern, keyed by
                        // uniqueId.
                        case 2:
                            //Server

                            List<Server> servers = new List<Server>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                // serv is declared inside the foreach braces, so the Service
                                // branch can declare a local with the same name.
                                Server serv = db.Servers.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (serv == null)
                                {
                                    serv = new Server();
                                }
                                servers.Add(serv);
                                
                            }


                            List<ServerViewModel> serverViewModel = servers.Select(server => new ServerViewModel(server)).ToList();
                            BindData(serverViewModel, "Name");
                            BindData(list);
                            break;

                        // Service records are wrapped in ServiceViewModel and bound with "Type
                        // name".
                        case 3:
                            //Service



                            List<Service> serviceInstances = new List<Service>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                // A second loop local called serv; this one holds a Service, not a
                                // Server.
                                Service serv = db.Services.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (serv == null)
                                {
                                    serv = new Service();
                                }
                                serviceInstances.Add(serv);
                                
                            }


                            List<ServiceViewModel> serviceViewModel = serviceInstances.Select(svc => new ServiceViewModel(svc)).ToList();
                            BindData(serviceViewModel, "Type name");
                            BindData(list);
                            break;

                        // FarmSolution entities are wrapped in SolutionViewModel; the view-model
                        // name drops the Farm prefix.
                        case 4:
                            //Solution

                            List<FarmSolution> Solutions = new List<FarmSolution>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                // The lookup goes to the FarmSolutions set, keyed by uniqueId.
                                FarmSolution solu = db.FarmSolutions.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (solu == null)
                                {
                                    solu = new FarmSolution();
                                }
                                Solutions.Add(solu);
                                
                            }


                            List<SolutionViewModel> solViewModel = Solutions.Select(solu => new SolutionViewModel(solu)).ToList();
                            BindData(solViewModel, "Name");
                            BindData(list);
                            break;

                        // Web applications are bound with "Title".
                        case 5:
                            //Web Application

                            List<WebApplication> webappInstances = new List<WebApplication>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                WebApplication webapp = db.WebApplications.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (webapp == null)
                                {
                                    webapp = new WebApplication();
                                }
                                webappInstances.Add(webapp);
                                
                            }


                            List<WebApplicationViewModel> webappViewModel = webappInstances.Select(webapp => new WebApplicationViewModel(webapp)).ToList();
                            BindData(webappViewModel, "Title");
                            BindData(list);
                            break;
                        // The loop local webapp here holds a ContentDatabase; the name is reused
                        // from the branch above and only its declared type matters.
                        case 6:
                            //Content Database
                            List<ContentDatabase> contentdb = new List<ContentDatabase>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                ContentDatabase webapp = db.ContentDatabases.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (webapp == null)
                                {
                                    webapp = new ContentDatabase();
                                }
                                contentdb.Add(webapp);
                                
                            }
                            // ContentDBViewModel takes the ContentDatabase entity, placeholder
                            // included.
                            List<ContentDBViewModel> contentdbModel = contentdb.Select(webapp => new ContentDBViewModel(webapp)).ToList();
                            BindData(contentdbModel, "Name");
                            BindData(list);
                            break;
                        // WebApplicationFeature records are wrapped in FeatureViewModel, the same
                        // view-model type as the Site Feature branch (12). Both branches therefore
                        // pass a List<FeatureViewModel> to BindData.
                        case 7:
                            //Feature
                            List<WebApplicationFeature> webappFeatureInstances = new List<WebApplicationFeature>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                WebApplicationFeature webApp = db.WebApplicationFeatures.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (webApp == null)
                                {
                                    webApp = new WebApplicationFeature();
                                }
                                webappFeatureInstances.Add(webApp);
                                
                            }


                            List<FeatureViewModel> webappFeatureViewModel = webappFeatureInstances.Select(webapp => new FeatureViewModel(webapp)).ToList();
                            BindData(webappFeatureViewModel, "Name");
                            BindData(list);
                            break;

                        // WebTemplate entities are wrapped in WebtemplateViewModel and bound with
                        // "Name".
                        case 8:
                            //WebTemplate
                            List<WebTemplate> webtemplateInstances = new List<WebTemplate>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                WebTemplate webapp = db.WebTemplates.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (webapp == null)
                                {
                                    webapp = new WebTemplate();
                                }
                                webtemplateInstances.Add(webapp);
                                
                            }


                            List<WebtemplateViewModel> webappTemplateViewModel = webtemplateInstances.Select(stemp => new WebtemplateViewModel(stemp)).ToList();
                            BindData(webappTemplateViewModel, "Name");
                            BindData(list);
                            break;

                        // Site collections are bound with lowercase "url", while the Form and List
                        // View branches pass "Url". Each literal is used as written.
                        case 9:
                            //SiteCollection



                            List<SiteCollection> siteCollection = new List<SiteCollection>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                SiteCollection sitcol = db.SiteCollections.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (sitcol == null)
                                {
                                    sitcol = new SiteCollection();
                                }
                                siteCollection.Add(sitcol);
                                
                            }
                            List<SiteCollectionViewModel> sitecolViewModel = siteCollection.Select(sitcol => new SiteCollectionViewModel(sitcol)).ToList();
                            BindData(sitecolViewModel, "url");
                            BindData(list);
                            break;

                        // Webs are bound with "Title", like web applications.
                        case 10:
                            //Web


                            List<Web> webColInstances = new List<Web>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                Web webCol = db.Webs.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (webCol == null)
                                {
                                    webCol = new Web();
                                }
                                webColInstances.Add(webCol);
                                
                            }
                            List<WebViewModel> webColViewModel = webColInstances.Select(web => new WebViewModel(web)).ToList();
                            BindData(webColViewModel, "Title");
                            BindData(list);
                            break;

                        // Label 12 follows 10; code 11 has no section, so an entry of that type
                        // binds nothing.
                        case 12:
                            //Site Feature

                            List<SiteFeature> siteFeatureInstances = new List<SiteFeature>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                SiteFeature siteFeature = db.SiteFeatures.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (siteFeature == null)
                                {
                                    siteFeature = new SiteFeature();
                                }
                                siteFeatureInstances.Add(siteFeature);
                                
                            }


                            // SiteFeature entities also go through the FeatureViewModel
                            // constructor, so feature rows from both scopes have the same shape.
                            List<FeatureViewModel> siteFeatureViewModel = siteFeatureInstances.Select(fetur => new FeatureViewModel(fetur)).ToList();
                            BindData(siteFeatureViewModel, "Name");
                            BindData(list);
                            break;

                        // SiteColumn entities are wrapped in FieldViewModel, the same view-model
                        // type the List Fields branch (19) builds from ListColumn.
                        case 13:
                            //Site Columns
                            List<SiteColumn> fields = new List<SiteColumn>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                SiteColumn fld = db.SiteColumns.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new SiteColumn();
                                }
                                fields.Add(fld);
                                
                            }


                            List<FieldViewModel> fieldsViewModel = fields.Select(fld => new FieldViewModel(fld)).ToList();
                            BindData(fieldsViewModel, "Name");
                            BindData(list);
                            break;

                        // Group records use the usual uniqueId lookup with an empty Group as
                        // placeholder.
                        case 14:
                            //Groups

                            List<Group> groups = new List<Group>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                Group fld = db.Groups.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new Group();
                                }
                                groups.Add(fld);
                                
                            }


                            List<GroupViewModel> groupsViewModel = groups.Select(fld => new GroupViewModel(fld)).ToList();
                            BindData(groupsViewModel, "Name");
                            BindData(list);
                            break;
                        // SiteContentType entities are wrapped in ContentTypeViewModel, shared
                        // with the List Content Types branch (18).
                        case 15:
                            //Site Content Types
                            List<SiteContentType> contenttypes = new List<SiteContentType>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                SiteContentType fld = db.SiteContentTypes.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new SiteContentType();
                                }
                                contenttypes.Add(fld);
                                
                            }


                            List<ContentTypeViewModel> contenttypesViewModel = contenttypes.Select(fld => new ContentTypeViewModel(fld)).ToList();
                            BindData(contenttypesViewModel, "Name");
                            BindData(list);
                            break;
                        // Label 35 sits between 15 and 16. C# picks a switch section by value, not
                        // by position, so section order does not affect which one runs.
                        case 35:
                            //Workflows

                            List<Workflow> Workflows = new List<Workflow>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                Workflow workflow = db.Workflows.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (workflow == null)
                                {
                                    workflow = new Workflow();
                                }
                                Workflows.Add(workflow);
                                
                            }


                            List<WorkflowViewModel> workflowViewModel = Workflows.Select(workflow => new WorkflowViewModel(workflow)).ToList();
                            // Workflows are bound with "Workflow Name".
                            BindData(workflowViewModel, "Workflow Name");
                            BindData(list);
                            break;
                        // The data-model type is written in full because System.Windows.Documents,
                        // also imported, has its own List class. A bare List would be ambiguous
                        // here.
                        case 16:
                            //List
                            List<Pelvera.SPInsight.Core.Models.DataModels.List> lists = new List<Pelvera.SPInsight.Core.Models.DataModels.List>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                // The full name is needed again for the loop local, because the
                                // using directives bring in more than one non-generic List type.
                                Pelvera.SPInsight.Core.Models.DataModels.List fld = db.Lists.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new Pelvera.SPInsight.Core.Models.DataModels.List();
                                }
                                lists.Add(fld);

                            }


                            List<ListViewModel> listsViewModel = lists.Select(fld => new ListViewModel(fld)).ToList();
                            BindData(listsViewModel, "Title");
                            BindData(list);
                            break;
                        // ListTemplate entities go to ListtemplateViewModel. AllListTemplate
                        // entities are handled separately by branch 30.
                        case 17:
                            //Custom Lists

                            List<ListTemplate> customlists = new List<ListTemplate>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                ListTemplate stemp = db.ListTemplates.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (stemp == null)
                                {
                                    stemp = new ListTemplate();
                                }
                                customlists.Add(stemp);
                                
                            }


                            List<ListtemplateViewModel> customlistViewModel = customlists.Select(stemp => new ListtemplateViewModel(stemp)).ToList();
                            BindData(customlistViewModel, "Name");
                            BindData(list);
                            break;
                        // ListContentType entities are wrapped in ContentTypeViewModel, the
                        // view-model type also built from SiteContentType in branch 15.
                        case 18:
                            //List Content Types


                            List<ListContentType> templateContents = new List<ListContentType>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                ListContentType stemp = db.ListContentTypes.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (stemp == null)
                                {
                                    stemp = new ListContentType();
                                }
                                templateContents.Add(stemp);
                                
                            }


                            // The lambda parameter is named fld although the items are content
                            // types; only the type matters.
                            List<ContentTypeViewModel> templateViewModel = templateContents.Select(fld => new ContentTypeViewModel(fld)).ToList();
                            BindData(templateViewModel, "Name");
                            BindData(list);
                            break;

                        // ListColumn entities become FieldViewModel, matching the Site Columns
                        // branch.
                        case 19:
                            //List Fields
                            List<ListColumn> listfields = new List<ListColumn>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                ListColumn fld = db.ListColumns.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new ListColumn();
                                }
                                listfields.Add(fld);
                                
                            }


                            List<FieldViewModel> listfieldsViewModel = listfields.Select(fld => new FieldViewModel(fld)).ToList();
                            BindData(listfieldsViewModel, "Name");
                            BindData(list);
                            break;
                        // Event receivers follow the usual lookup with an empty EventReceiver as
                        // placeholder.
                        case 20:
                            //Event Receivers
                            List<EventReceiver> eventReceivers = new List<EventReceiver>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                EventReceiver fld = db.EventReceivers.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new EventReceiver();
                                }
                                eventReceivers.Add(fld);
                                
                            }


                            List<EventReceiverViewModel> eventreceiversViewModel = eventReceivers.Select(fld => new EventReceiverViewModel(fld)).ToList();
                            BindData(eventreceiversViewModel, "Name");
                            BindData(list);
                            break;
                        // List forms are bound with "Url".
                        case 21:
                            //Form
                            List<ListForm> ListForms = new List<ListForm>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                ListForm fld = db.ListForms.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new ListForm();
                                }
                                ListForms.Add(fld);
                                
                            }


                            List<ListFormViewModel> listFormViewModel = ListForms.Select(fld => new ListFormViewModel(fld)).ToList();
                            BindData(listFormViewModel, "Url");
                            BindData(list);
                            break;
                        // UserCustomAction entities are wrapped in UserCustomActionViewModel and
                        // bound with "Name".
                        case 22:
                            //UserCustomActions

                            List<UserCustomAction> UserCustomActions = new List<UserCustomAction>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                UserCustomAction fld = db.UserCustomActions.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new UserCustomAction();
                                }
                                UserCustomActions.Add(fld);

                            }


                            List<UserCustomActionViewModel> userCustomActionViewModel = UserCustomActions.Select(fld => new UserCustomActionViewModel(fld)).ToList();
                            BindData(userCustomActionViewModel, "Name");
                            BindData(list);
                            break;

                        // WorkflowAssociation entities use the usual uniqueId lookup and
                        // placeholder.
                        case 23:
                            //WorkflowAssociation

                            List<WorkflowAssociation> WorkflowAssociations = new List<WorkflowAssociation>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                WorkflowAssociation fld = db.WorkflowAssociations.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new WorkflowAssociation();
                                }
                                WorkflowAssociations.Add(fld);

                            }


                            List<WorkflowAssociationViewModel> workflowAssociationViewModel = WorkflowAssociations.Select(fld => new WorkflowAssociationViewModel(fld)).ToList();
                            BindData(workflowAssociationViewModel, "Name");
                            BindData(list);
                            break;

                        // System.Windows.Controls, which is imported, also defines ListView.
                        // Writing the data-model ListView in full avoids the name clash.
                        case 24:
                            //List View

                            List<Pelvera.SPInsight.Core.Models.DataModels.ListView> ListViews = new List<Pelvera.SPInsight.Core.Models.DataModels.ListView>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                Pelvera.SPInsight.Core.Models.DataModels.ListView fld = db.ListViews.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new Pelvera.SPInsight.Core.Models.DataModels.ListView();
                                }
                                ListViews.Add(fld);

                            }


                            List<ListViewViewModel> listViewViewModel = ListViews.Select(fld => new ListViewViewModel(fld)).ToList();
                            // List views are bound with "Url", like forms.
                            BindData(listViewViewModel, "Url");
                            BindData(list);
                            break;

                        // Code 25 has no section. Web parts use label 26 and are bound with
                        // "WebPart name".
                        case 26:
                            //Web Parts

                            List<WebPart> WebParts = new List<WebPart>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                WebPart fld = db.WebParts.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new WebPart();
                                }
                                WebParts.Add(fld);

                            }


                            List<WebPartsViewModel> webPartsViewModel = WebParts.Select(fld => new WebPartsViewModel(fld)).ToList();
                            BindData(webPartsViewModel, "WebPart name");
                            BindData(list);
                            break;
                        // AllListTemplate entities are wrapped in AllListTemplateViewModel and
                        // bound with "Name".
                        case 30:
                            //Custom List Templates
                            List<AllListTemplate> customlistTemp = new List<AllListTemplate>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                AllListTemplate stemp = db.AllListTemplates.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (stemp == null)
                                {
                                    stemp = new AllListTemplate();
                                }
                                customlistTemp.Add(stemp);
                                
                            }


                            List<AllListTemplateViewModel> customlistTempViewModel = customlistTemp.Select(stemp => new AllListTemplateViewModel(stemp)).ToList();
                            BindData(customlistTempViewModel, "Name");

                            BindData(list);
                            break;

                        // Label 34 comes before 31 in the source; that does not change which
                        // section runs.
                        case 34:
                            //Site Permission
                            List<SitePermission> sitepermissions = new List<SitePermission>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                // SitePermissions is the same set the List Permission branch (38)
                                // queries by Url.
                                SitePermission stemp = db.SitePermissions.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (stemp == null)
                                {
                                    stemp = new SitePermission();
                                }
                                sitepermissions.Add(stemp);
                                
                            }


                            List<SitePermissionViewModel> sitepermissionTempViewModel = sitepermissions.Select(stemp => new SitePermissionViewModel(stemp)).ToList();
                            BindData(sitepermissionTempViewModel, "Name");

                            BindData(list);
                            break;

                        // AllSiteTemplate entities are wrapped in AllSiteTemplateViewModel and
                        // bound with "Name".
                        case 31:
                            //All Site Templates
                            List<AllSiteTemplate> siteTemp = new List<AllSiteTemplate>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                AllSiteTemplate stemp = db.AllSiteTemplates.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (stemp == null)
                                {
                                    stemp = new AllSiteTemplate();
                                }
                                siteTemp.Add(stemp);
                                
                            }


                            List<AllSiteTemplateViewModel> customSitelistTempViewModel = siteTemp.Select(stemp => new AllSiteTemplateViewModel(stemp)).ToList();
                            BindData(customSitelistTempViewModel, "Name");

                            BindData(list);
                            break;

                        // User records are wrapped in UserViewModel and bound with "Name".
                        case 41:
                            //Users

                            List<User> users = new List<User>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                User fld = db.Users.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new User();
                                }
                                users.Add(fld);

                            }


                            List<UserViewModel> userViewModel = users.Select(user => new UserViewModel(user)).ToList();
                            BindData(userViewModel, "Name");
                            BindData(list);
                            break;

                        // Permission levels come from WebPermissionLevels. The loop local is named
                        // user but holds a WebPermissionLevel.
                        case 44:
                            //Permission Levels

                            List<WebPermissionLevel> Permissions = new List<WebPermissionLevel>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                WebPermissionLevel user = db.WebPermissionLevels.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (user == null)
                                {
                                    user = new WebPermissionLevel();
                                }
                                Permissions.Add(user);

                            }


                            // PermissionLevelViewModel is built from WebPermissionLevel,
                            // placeholder included.
                            List<PermissionLevelViewModel> userPermissionViewModel = Permissions.Select(user => new PermissionLevelViewModel(user)).ToList();
                            BindData(userPermissionViewModel, "Name");
                            BindData(list);
                            break;

                        // This branch has two lookup paths, chosen per entry by whether the entry
                        // carries a Url.
                        case 38:
                            //List Permission

                            List<ListPermission> NewListPermission = new List<ListPermission>();

                            foreach (ComparisonDetails compDetail in list)
                            {
                                // An entry with a non-empty Url is resolved against
                                // SitePermissions instead. A null and an empty Url both take the
                                // else path.
                                if (compDetail.Url != null && compDetail.Url != "")
                                {
                                    // The match uses the web's ServerRelativeUrl plus Id and Name
                                    // rather than UniqueId. For example, an entry with Url
                                    // "/sites/a", Id 5 and Name "Readers" selects only the
                                    // permission with that Id and Name on the web at "/sites/a".
                                    // Unlike the other lookups this query omits AsNoTracking.
                                    var newListPermissions = from m in db.SitePermissions where (m.webs.ServerRelativeUrl == compDetail.Url) && (m.Id == compDetail.Id) && (m.Name == compDetail.Name) select m;
                                    // AsEnumerable moves the rest of the pipeline into memory.
                                    // FirstOrDefault then takes the first result as it is read,
                                    // not through a database-side limit.
                                    SitePermission newFld = newListPermissions.AsEnumerable<SitePermission>().FirstOrDefault();

                                    // The site permission is copied into a new ListPermission so
                                    // that both paths yield the same element type. Only Name, Id,
                                    // AccountType, GroupDescription and PermissionLevel are
                                    // copied; every other property keeps its default.
                                    ListPermission permits = new ListPermission();
                                    permits.Name = newFld.Name;
                                    permits.Id = newFld.Id;
                                    permits.AccountType = newFld.AccountType;
                                    permits.GroupDescription = newFld.GroupDescription;
                                    permits.PermissionLevel = newFld.PermissionLevel;
                                    NewListPermission.Add(permits);
                                }

                                else
                                {
                                    // Entries without a Url are looked up in ListPermissions by
                                    // UniqueId, untracked, like the other branches.
                                    var ListPermissions = from m in db.ListPermissions.AsNoTracking()
                                                          where (m.uniqueId == compDetail.UniqueId)
                                                          select m;

                                    ListPermission fld = ListPermissions.FirstOrDefault<ListPermission>();


                                    // A missing ListPermission gets an empty placeholder, as in
                                    // the other branches.
                                    if (fld == null)
                                    {
                                        fld = new ListPermission();
                                    }
                                    NewListPermission.Add(fld);
                                }
                            }


                            // Both paths feed one list, so ListPermissionViewModel receives
                            // ListPermission objects from either path in entry order.
                            List<ListPermissionViewModel> myListPermissionViewModel = NewListPermission.Select(user => new ListPermissionViewModel(user)).ToList();
                            BindData(myListPermissionViewModel, "Name");
                            BindData(list);
                            break;

                        // Site pages are bound with "Site Page Title".
                        case 36:
                            //Site pages
                            List<SitePage> Sitepages = new List<SitePage>();
                            
                            foreach (ComparisonDetails compDetail in list)
                            {
                                SitePage fld = db.SitePages.AsNoTracking().Where(s => s.uniqueId == compDetail.UniqueId).FirstOrDefault();
                                if (fld == null)
                                {
                                    fld = new SitePage();
                                }
                                Sitepages.Add(fld);
                                
                            }


                            // The lambda parameter is named user but holds a SitePage.
                            List<SitePagesViewModel> sitePagesViewModel = Sitepages.Select(user => new SitePagesViewModel(user)).ToList();
                            BindData(sitePagesViewModel, "Site Page Title");
                            BindData(list);
                            break;


                        // Lists/Items does not build a typed view-model list. It fills
                        // ContainerDetailsGridView directly and then calls only the BindData(list)
                        // overload.
                        case 39:
                            //Lists/Items
                            try
                            {
                                //Metadata

                                DataTable dataArray = new DataTable();
                                // One element is added per entry even when no metadata row exists,
                                // in which case FirstOrDefault yields null. This keeps the element
                                // count equal to list.Count.
                                List<ListItemMetaDataViewModel> listItemMetaDatas = new List<ListItemMetaDataViewModel>();
                                foreach (ComparisonDetails compDetail in list)
                                {

                                    // AsEnumerable loads the matching rows before the
                                    // ListItemMetaDataViewModel constructor runs, because LINQ to
                                    // Entities accepts only parameterless constructors in a query.
                                    var metaData = (from m in db.ListItemMetaDatas where m.uniqueId == compDetail.UniqueId select m).AsEnumerable().Select(listItemMetaData => new ListItemMetaDataViewModel(listItemMetaData)).FirstOrDefault();

                                    listItemMetaDatas.Add(metaData);
                                }

                                // The field values read from XML below are written into the rows
                                // of this table, one row per entry by index.
                                dataArray = ConvertToDataTable(listItemMetaDatas);

                                // Counts entries, not rows written, so it stays equal to the
                                // entry's position even when an entry has no metadata.
                                int listItemIndex = 0;
                                // Set only from the first entry's metadata, and used as the
                                // reference side when the second entry is compared.
                                XPathNavigator xmlNavigator = null;
                                string listItemValue1 = "";
                                string listItemValue2 = "";
                                //Scan the List////
                                foreach (ComparisonDetails compDetail in list)
                                {
                                    // Collects the field names of the parent list, matched by the
                                    // entry's JobId and ParentUniqueId, so items of the same list
                                    // share one set of fields.
                                    var results = (from m in db.ListColumns where ((m.JobId == compDetail.JobId) && (m.List.uniqueId == compDetail.ParentUniqueId)) select m.Name).ToList();

                                    // Matching JobId as well as UniqueId selects the metadata from
                                    // this entry's own job, not from another job with the same
                                    // UniqueId.
                                    var meta = (from m in db.ListItemMetaDatas where ((m.JobId == compDetail.JobId) && (m.uniqueId == compDetail.UniqueId)) select m).AsEnumerable().Select(m => m.MetaData).FirstOrDefault();

                                    // An entry without metadata adds no columns and writes no
                                    // values; its row keeps what the conversion put there, and the
                                    // index still advances.
                                    if (meta != null)
                                    {
                                        // For the first entry the XML is parsed into the reference
                                        // navigator. Malformed XML makes LoadXml throw, which the
                                        // inner catch logs.
                                        if (compDetail == list[0])
                                        {
                                            XmlDocument navi1 = new XmlDocument();
                                            navi1.LoadXml(meta);
                                            xmlNavigator = navi1.CreateNavigator();
                                        }

                                        // Every entry with metadata, including the first, is
                                        // parsed again into its own navigator for reading values.
                                        XmlDocument navi = new XmlDocument();
                                        navi.LoadXml(meta);
                                        var navigator = navi.CreateNavigator();
                                        // Each field is handled against this entry's XML: make
                                        // sure a column exists, compare the value if this is the
                                        // second entry, then store the value.
                                        for (int j = 0; j < results.Count; j++)
                                        {
                                            // The check avoids adding a column twice across
                                            // entries. A field whose name matches a column that
                                            // already exists is written into that column instead.
                                            if (!dataArray.Columns.Contains(results[j]))
                                            {
                                                // Added with the string data type that
                                                // DataColumnCollection.Add(string) gives a new
                                                // column.
                                                dataArray.Columns.Add(results[j]);
                                            }

                                            // Only the second entry is compared, and only against
                                            // the first. In a list of three items, the third
                                            // item's differences are never filled here, and an
                                            // entry whose differences is null is skipped.
                                            if (list.Count > 1 && list[1] == compDetail && compDetail.differences != null)
                                            {
                                                listItemValue1 = "";
                                                listItemValue2 = "";
                                                // The field name is placed directly in the XPath, so
                                                // a name that is not a valid XML element name makes
                                                // the expression fail and the inner catch logs it.
                                                // SelectSingleNode returns the first matching
                                                // element anywhere in the document, or null.
                                                if (xmlNavigator.SelectSingleNode("//" + results[j]) != null)
                                                {
                                                    // listItemValue1 and listItemValue2 are declared
                                                    // outside the loops and cleared for each column.
                                                    // A column missing from one XML therefore leaves
                                                    // that value empty.
                                                    listItemValue1 = xmlNavigator.GetValue("//" + results[j]);
                                                }
                                                // Same check against the current entry's XML.
                                                if (navigator.SelectSingleNode("//" + results[j]) != null)
                                                {
                                                    listItemValue2 = navigator.GetValue("//" + results[j]);
                                                }
                                                // A field counts as different only when both values
                                                // are present and differ ignoring case. For example,
                                                // "Draft" against "draft" is not recorded, "Draft"
                                                // against "Final" is, and "" against "Final" is not.
                                                if (listItemValue1 != "" && listItemValue2 != "" && listItemValue1.ToLower() != listItemValue2.ToLower())
                                                {
                                                    // The field name is appended to the second entry's
                                                    // differences, which BindData(list) receives below.
                                                    compDetail.differences.Add(results[j]);
                                                }
                                            }
                                            // Select counts every match of the path, so the value
                                            // is written only when the element exists at least
                                            // once in this entry's XML.
                                            if (navigator.Select("//" + results[j]).Count > 0)
                                            {
                                                // This assumes the converted table holds one row per
                                                // entry in list order. With fewer rows the Rows
                                                // indexer throws and the inner catch logs it.
                                                dataArray.Rows[listItemIndex][results[j]] = navigator.GetValue("//" + results[j]);
                                            }
                                        }
                                    }
                                    listItemIndex++;
                                }
                                // The old source is cleared before the new table is assigned.
                                ContainerDetailsGridView.DataSource = null;
                                // The grid is bound to the table that GenerateTransposedTable
                                // returns for dataArray, with "Item Name" as its string argument.
                                ContainerDetailsGridView.DataSource = GenerateTransposedTable(dataArray, "Item Name");
                                // Columns[0] requires the bound table to produce at least one
                                // column. FromArgb(225, 225, 225) is an opaque light grey that
                                // sets the first column apart.
                                ContainerDetailsGridView.Columns[0].DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(225, 225, 225);
                                ContainerDetailsGridView.Columns[0].DefaultCellStyle.ForeColor = System.Drawing.Color.Black;
                                // Called only after the grid is filled, so the second entry's
                                // differences from the loop above are already in place.
                                BindData(list);
                                // Reached only if every earlier step succeeded; when an exception
                                // is thrown the table is not disposed here.
                                dataArray.Dispose();
                            }
                            catch (Exception ex)
                            {
                                // Failures in this branch are logged under "case 39" and stop
                                // here. They never reach the outer catch, so no "ShowData" entry
                                // is written for them.
                                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "case 39", ex);
                            }
                            // Ends the branch whether or not the inner try succeeded.
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // Logs everything not caught inside a branch; the error is not rethrown, and
                    // ShowData returns normally.
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TreeListView", "ShowData", ex);
                }
            }

    }

}
