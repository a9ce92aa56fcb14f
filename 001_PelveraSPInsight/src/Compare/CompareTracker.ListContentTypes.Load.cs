/*
 * Rebuilds the stored list content type comparison from the lists the outer tracker already holds
 * in compareDataModelList. It empties the source and target list content type tables. It then
 * writes one source row for each content type that a list in the primary job has, and one target
 * row for each matching content type in another job's copy of that list, with the computed
 * difference. Lists are matched across jobs by parent web url and title when agents differ,
 * otherwise by list id; content types are matched by name or by id under the same rule. Errors are
 * logged, and the final save and the dictionarynodes entry still follow.
 */
using Microsoft.AspNet.SignalR;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Microsoft.SharePoint.Client;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// Track the Website Compare source and target 
    /// </summary>
   public partial class CompareTracker:IDisposable
    {


        #region ITracker implementation (Inner Class)
        internal partial class ListContentTypeTracker : ITracker, IDisposable
        {
            /// <summary>
            /// identifies a list by title and url or by id
            /// </summary>
            internal class ListIdentity
            {
                public string Title { get; set; }
                public string Url { get; set; }
                public Guid Id { get; set; }
            }

            /// <summary>
            /// loading the list into database 
            /// </summary>
            public async Task Load()
            {
                // One context serves the whole load, so the removals, every added row and the
                // final save share one unit of work against the connection string of the outer
                // tracker.
                using (Pelvera.SPInsight.Core.Models.DataModels.SharePointContext context = new SharePointContext(compareTracker.DBConnectionString.GetConnectionString()))
                {
                    // Any exception from here on is only logged; rows already saved stay in place,
                    // and the finally block still saves and registers the node.
                    try
                    {
                        /* remove the  entries in list content type table */
                        context.SourceListContentTypes.RemoveRange(context.SourceListContentTypes);
                        // RemoveRange only queues the deletions on the context; they reach the
                        // database at the first SaveChangesAsync below, or at the final
                        // SaveChanges when no row is added.
                        context.TargetListContentTypes.RemoveRange(context.TargetListContentTypes);
                       
                        #region Insert the data in to LISTContentType Table

                        /*fill the source list content type source for displaying idffernt agent  details to grid*/
                         var primaryJobId = (from m in compareTracker.nodeInfoList
                                                      where m.IsPrimary
                                                      select m).Select(m=>m.JobId).FirstOrDefault();

                         // Holds only the lists of the primary job; a group's position in this
                         // list decides whether a source side exists for it.
                         List<Core.Models.DataModels.List> primaryJoblists = new List<Core.Models.DataModels.List>();
                         // Collects one matching key per distinct list, in the order first seen;
                         // the primary job's lists are not given priority here.
                         List<ListProperty> targetparameters = new List<ListProperty>();
                         // With no list data nothing is inserted, but the tables are still emptied
                         // and the node is still registered in the finally block.
                         if (compareTracker.compareDataModelList != null)
                         {

                             // With DifferentAgent, lists from different jobs have unrelated ids,
                             // so they are matched by parent web url and title;
                             // otherwise the list id is shared across jobs and is used directly.
                             IEnumerable<ListProperty> srcparameters = compareTracker._agentType == AgentType.DifferentAgent ? compareTracker.compareDataModelList.Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }) : compareTracker.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID });
                             foreach (var lstproperty in srcparameters)
                             {
                                 // Set to true when an equal key is already collected, so a list
                                 // present in three jobs yields one key rather than three.
                                 bool foo;
                                 if (compareTracker._agentType == AgentType.DifferentAgent)
                                 {
                                     // Only the first settings entry decides the scope; at list
                                     // scope and at any other scope a list is matched by url and
                                     // title, as ListContentTypes.Show groups them.
                                     if (compareTracker._settings[0].Scope == (int)ScopeType.List)
                                         foo = targetparameters.Where(lst => lst.Title == lstproperty.Title &&
                                                 lst.Url == lstproperty.Url).Count() > 0 ? true : false;
                                     else
                                         foo = targetparameters.Where(lst => lst.Url == lstproperty.Url && lst.Title == lstproperty.Title).Count() > 0 ? true : false; 
                                 }
                                 else
	                                    foo = targetparameters.Where(lst => lst.Id == lstproperty.Id).Count() > 0 ? true : false; 
                                 
                                 if (!foo)
                                 targetparameters.Add(lstproperty);
                             }
                             // The primary job id comes from FirstOrDefault, so with no primary
                             // node it is the default value and this range may stay empty; every
                             // group then gets index -1.
                             primaryJoblists.AddRange(compareTracker.compareDataModelList.Where(lst => lst.JobId == primaryJobId));
                         }
                         // ListProperty does not override Equals or GetHashCode, so this set
                         // compares by reference and removes no further entries; the duplicate
                         // filtering was already done in the loop above.
                         HashSet<ListProperty> filteredparameters = new HashSet<ListProperty>(targetparameters);
                         targetparameters = null;
                         // Each entry stands for one list across all jobs; the body collects that
                         // group and writes its source and target rows.
                         foreach (var value in filteredparameters)
                         {
                             // Index of the group's list within primaryJoblists, or -1 when the
                             // primary job has no such list; -1 suppresses both the source row and
                             // the difference computation below.
                             int primaryidentifier = compareTracker._agentType == AgentType.DifferentAgent ?
                              compareTracker._settings[0].Scope == (int)ScopeType.List ? primaryJoblists.FindIndex(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title) : primaryJoblists.FindIndex(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title) : primaryJoblists.FindIndex(lst => lst.ID == value.Id);
                             // Gathers the same list from every job, such as one copy from the
                             // primary job and one from each other job, with the same key as used
                             // above.
                             List<Core.Models.DataModels.List> listdata = new List<Core.Models.DataModels.List>();
                             if (compareTracker._agentType == AgentType.DifferentAgent)
                                 if (compareTracker._settings[0].Scope == (int)ScopeType.List)
                                     listdata.AddRange(compareTracker.compareDataModelList.Where(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title).ToList());
                                 else
                                     listdata.AddRange(compareTracker.compareDataModelList.Where(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title).ToList());
                             else
                                 listdata.AddRange(compareTracker.compareDataModelList.Where(lst =>lst.ID == value.Id).ToList());
                             foreach (var additems in listdata)
                             {
                                 // Pairs the list with the node of its own job; a list whose job
                                 // has no node in nodeInfoList writes nothing.
                                 foreach (var node in compareTracker.nodeInfoList)
                                 {
                                     if (additems.JobId != node.JobId)
                                         continue;
                                     // Becomes the union of content type keys over the whole
                                     // group: names when agents differ, ids otherwise.
                                     List<string> contenttypenames = new List<string>();
                                     // Lists in the group whose ListContentTypes is null add no
                                     // names.
                                     if (additems.ListContentTypes != null)
                                     {
                                         // Walks every list in the group, not only additems. For
                                         // example, if the primary copy has {Document, Item} and
                                         // another copy has {Item, Report}, the union is
                                         // {Document, Item, Report}.
                                         foreach (var listproperty in listdata.Where(l => l.ListContentTypes != null))
                                         {
                                             if (compareTracker._agentType == AgentType.DifferentAgent)
                                                 contenttypenames.AddRange(listproperty.ListContentTypes.Select(item => item.Name).ToList());
                                             else
                                                contenttypenames.AddRange(listproperty.ListContentTypes.Select(item => item.Id).ToList());
                                         }

                                     }
                                     // The set removes keys shared by several copies, so each
                                     // content type key is handled once per group.
                                     var hashset = new HashSet<string>(contenttypenames);
                                     contenttypenames = null;
                                     foreach (var props in hashset)
                                     {
                                         // Only the group's first list drives row creation, so the
                                         // group's rows are written once. When that first list has
                                         // no content types the set is empty and the group writes
                                         // no rows.
                                         if (additems != listdata[0])
                                             continue;
                                         // Fresh per content type key; it stays unsaved and empty
                                         // when the primary copy lacks this key.
                                         CompareSourceListContentType srclstcttps = new CompareSourceListContentType();
                                         // Starts as a new non-null object and is replaced only
                                         // when the primary job's copy is visited; a target
                                         // compared without a primary copy therefore sees this
                                         // placeholder.
                                         ListContentType defaultsrccontenttype = new ListContentType();
                                         // OrderBy on a bool puts false before true, so lists of
                                         // the primary job come first and the source content type
                                         // is known before any other job's list is compared with
                                         // it.
                                         foreach (var listitem in listdata.OrderBy(l => l.JobId != primaryJobId))
                                         {
                                             foreach (var job in compareTracker.nodeInfoList)
                                             {
                                                 if (job.JobId != listitem.JobId)
                                                     continue;
                                                 // The source row belongs to the primary job only,
                                                 // and only when the primary job holds this list at
                                                 // all.
                                                 if (job.IsPrimary && !primaryidentifier.Equals(-1))
                                                 {
                                                     int filteredidentifier = -1;
                                                     if (compareTracker._agentType == AgentType.DifferentAgent)
                                                         defaultsrccontenttype= primaryJoblists[primaryidentifier].ListContentTypes?.Where(item => item.Name == props).FirstOrDefault();
                                                     else
                                                         defaultsrccontenttype= primaryJoblists[primaryidentifier].ListContentTypes?.Where(item => item.Id == props).FirstOrDefault();
                                                     // FindIndex gives -1 when the type is absent, and
                                                     // the ?? -1 gives the same result when the list has
                                                     // no content types.
                                                     if (compareTracker._agentType == AgentType.DifferentAgent)
                                                         filteredidentifier = primaryJoblists[primaryidentifier].ListContentTypes?.FindIndex(item => item.Name == props) ?? -1;
                                                     else
                                                         filteredidentifier = primaryJoblists[primaryidentifier].ListContentTypes?.FindIndex(item => item.Id == props) ?? -1;
                                                     // A source row is written only when the primary copy
                                                     // holds this content type; otherwise
                                                     // defaultsrccontenttype stays null and no difference
                                                     // is computed for the targets.
                                                     if (!filteredidentifier.Equals(-1))
                                                     {
                                                         var listurl = "";
                                                         // Builds the display path: at the root web it is
                                                         // "RootFolder[Title]"; otherwise, for example,
                                                         // "/sites/hr/Shared Documents [Documents]" from
                                                         // parent web "/sites/hr", root folder "Shared
                                                         // Documents" and title "Documents".
                                                         if (listitem.ParentWebUrl == "/")
                                                         {
                                                             listurl = string.Format("{0}[{1}]", listitem.RootFolder, listitem.Title);
                                                         }
                                                         else
                                                             listurl = string.Format("{0}/{1} [{2}]", listitem.ParentWebUrl, listitem.RootFolder, listitem.Title);
                                                         // The row records the list and the matched content
                                                         // type with their ids, unique ids and names, so the
                                                         // grid can show the source side of this key.
                                                         srclstcttps.jobId = listitem.JobId;
                                                         srclstcttps.ListId = listitem.ID;
                                                         srclstcttps.ListName = listitem.Title;
                                                         srclstcttps.ListUrl = listurl;
                                                         srclstcttps.ListUniqueId = listitem.uniqueId;
                                                         srclstcttps.ListContentTypeId = defaultsrccontenttype.Id;
                                                         srclstcttps.ListContentTypeUniqueId = defaultsrccontenttype.uniqueId;
                                                         srclstcttps.ListContentTypeName = defaultsrccontenttype.Name;
                                                         srclstcttps.ParentWebUrl = listitem.ParentWebUrl;
                                                         srclstcttps.ImageUrl = listitem.ImageUrl;
                                                         context.SourceListContentTypes.Add(srclstcttps);
                                                         // Saved at once, before the non-primary lists are
                                                         // visited, so target rows of this key can refer to a
                                                         // source row that is already stored.
                                                         await context.SaveChangesAsync();
                                                     }
                                                 }
                                                 // Created anew on each job visit so differences from
                                                 // one target list never carry over to the next.
                                                 ComparisonDetails differenceDetail = new ComparisonDetails();
                                                 differenceDetail.Type = SPTreeNodeType.ListContentTypes;
                                                 #region Target List Content Type
                                                 CompareTargetListContentType targetListcontenttype = new CompareTargetListContentType();
                                                 ListContentType defaulttargetcontenttype = new ListContentType();
                                                 // The primary job writes only source rows; every
                                                 // other job's copy of the list may add a target row.
                                                 if (!job.IsPrimary)
                                                 {
                                                     // Looks up the same key in the target copy; the
                                                     // result is null when the copy lacks the content
                                                     // type or has no content types.
                                                     if (compareTracker._agentType == AgentType.DifferentAgent)
                                                         defaulttargetcontenttype = listitem.ListContentTypes?.Where(item => item.Name == props).FirstOrDefault();
                                                     else
                                                         defaulttargetcontenttype = listitem.ListContentTypes?.Where(item => item.Id == props).FirstOrDefault();
                                                     int iterator = 0;
                                                     if (compareTracker._agentType == AgentType.DifferentAgent)
                                                         iterator = listitem.ListContentTypes?.FindIndex(item => item.Name == props) ?? -1;
                                                     else
                                                         iterator = listitem.ListContentTypes?.FindIndex(item => item.Id == props) ?? -1;
                                                     // defaultsrccontenttype holds the content type found
                                                     // while the primary list was visited, first in this
                                                     // pass over listdata.
                                                     if (!primaryidentifier.Equals(-1) && defaultsrccontenttype != null)
                                                     {
                                                         // The difference runs from the primary job's content
                                                         // type to the target's, so GetDifference returns the
                                                         // differing aspects as strings.
                                                         ContentTypeViewModel type_1 = new ContentTypeViewModel(defaultsrccontenttype);
                                                         ContentTypeViewModel type_2 = new ContentTypeViewModel(defaulttargetcontenttype);
                                                         differenceDetail.differences =type_1.GetDifference(type_2);
                                                     }
                                                     // A target row exists only when the target copy has
                                                     // the content type, so a type only the primary job
                                                     // has leaves a source row without a target.
                                                     if ((defaulttargetcontenttype!=null))
                                                     {
                                                         var listurl = "";
                                                         if (listitem.ParentWebUrl == "/")
                                                         {
                                                             listurl = string.Format("{0}[{1}]", listitem.RootFolder, listitem.Title);
                                                         }
                                                         else
                                                             listurl = string.Format("{0}/{1} [{2}]", listitem.ParentWebUrl, listitem.RootFolder, listitem.Title);
                                                         targetListcontenttype.jobId = listitem.JobId;
                                                         targetListcontenttype.ListId = listitem.ID;
                                                         targetListcontenttype.ListName = listitem.Title;
                                                         targetListcontenttype.ListUrl = listurl;
                                                         targetListcontenttype.ListUniqueId = listitem.uniqueId;
                                                         targetListcontenttype.ListContentTypeId = defaulttargetcontenttype.Id;
                                                         targetListcontenttype.ListContentTypeUniqueId = defaulttargetcontenttype.uniqueId;
                                                         targetListcontenttype.ListContentTypeName = defaulttargetcontenttype.Name;
                                                         targetListcontenttype.ParentWebUrl = listitem.ParentWebUrl;
                                                         targetListcontenttype.ImageUrl = listitem.ImageUrl;
                                                         // The link to the source row is set only when a
                                                         // source content type was found and its uniqueId is
                                                         // nonzero.
                                                         if (defaultsrccontenttype != null && defaultsrccontenttype.uniqueId != 0)
                                                             targetListcontenttype.SourceListContentType = srclstcttps;
                                                         // Joins the differences with commas; for example,
                                                         // ["Name", "Description"] gives "Name,Description,"
                                                         // before the trailing comma is cut.
                                                         string getDiffrence = "";
                                                         if (differenceDetail.differences != null)
                                                         {
                                                             foreach (string i in differenceDetail.differences)
                                                                 getDiffrence += i + ",";
                                                         }
                                                         // An empty string means no differences or no
                                                         // comparison, and then Difference is left unset
                                                         // rather than set to an empty value.
                                                         if (getDiffrence != "")
                                                         {
                                                             string result = getDiffrence.Substring(0, getDiffrence.Length - 1);
                                                             targetListcontenttype.Difference = result;
                                                         }
                                                         // The flag is "Different" for one or more
                                                         // differences and "Same" for an empty result; with
                                                         // no comparison (no source content type) it is left
                                                         // unset.
                                                         if (differenceDetail.differences != null)
                                                         {
                                                             if (differenceDetail.differences.Count > 0)
                                                                 targetListcontenttype.Flag = "Different";
                                                             else
                                                                 targetListcontenttype.Flag = "Same";
                                                         }
                                                         // Each target row is saved as soon as it is built,
                                                         // so rows written before an exception remain stored.
                                                         context.TargetListContentTypes.Add(targetListcontenttype);
                                                         await context.SaveChangesAsync();
                                                     }
                                                 }
                                                 #endregion
                                             }
                                         }
                                     }
                                 }
                             }
                         }
                        #endregion
                    }
                    catch (Exception e)
                    {
                        // The error is written under the labels "TrackBase" and "Load(Web)", and
                        // the method returns normally, so callers see no failure.
                        Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", e);
                    }
                    finally
                    {
                        // Runs on success and after a logged error alike, storing the queued
                        // deletions and any rows added before the failure.
                        context.SaveChanges();
                        // Registers the list content types node with its display text once loading
                        // ends, whether or not rows were written.
                        compareTracker.dictionarynodes.Add(SPTreeNodeType.ListContentTypes, "List content types");
                    }
                }
            }
        }
        #endregion 
    }
}
