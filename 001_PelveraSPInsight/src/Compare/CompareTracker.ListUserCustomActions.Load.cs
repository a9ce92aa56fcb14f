/*
 * Compares the user custom actions of the gathered lists across all compared jobs and stores the
 * result through SharePointContext. Load clears the stored source and target rows, then groups the
 * lists from every job under one key each. The key is title plus parent web URL (or title alone at
 * scope 3) when agents differ, and list ID otherwise. For each key it gathers the action titles or
 * IDs from every job. The primary job's matching action is saved as a source row, and each other
 * job's matching action as a target row linked to it and flagged from a property difference.
 */
using System;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Linq;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class UserCustomActionTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Rebuilds the stored list user custom action comparison for every list gathered in
            /// _compare.compareDataModelList. The primary job's actions are saved as sources and every other job's
            /// matching actions as targets, each marked Same or Different. The web argument is not
            /// read here. Because the method is async void, the caller cannot await it, and an
            /// exception raised after the first await is caught only by the catch block below.
            /// </summary>
            public async void Load(Web web)
            {
                // The context lives for the whole method, including every await below, so all
                // queued changes and the final save in finally go through this one instance before
                // it is disposed.
                using (var context = new SharePointContext(_compare.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // RemoveRange only marks the existing rows as deleted; they leave the
                        // database at the first save, which is either the first SaveChangesAsync
                        // below or the SaveChanges in finally if no row is written.
                        context.SourceListUserCustomActions.RemoveRange(context.SourceListUserCustomActions);
                        context.TargetListUserCustomActions.RemoveRange(context.TargetListUserCustomActions);
                        // Takes the job of the first node marked IsPrimary; if no node is primary
                        // this is the default value, no list matches it, and lstlists stays empty.
                        var primaryJobID = _compare.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();
                        // Holds only the primary job's lists (filled at the end of this block);
                        // the indexes found in it below decide whether a source action exists.
                        List<List> lstlists = new System.Collections.Generic.List<List>();
                        // Collects one key per distinct list across all jobs, so each list is
                        // compared once however many jobs contain it.
                        List<ListProperty> lstmergelists = new List<ListProperty>();
                        if (_compare.compareDataModelList != null)
                        {
                            List<ListProperty> lstproperties = new List<ListProperty>();
                            // Across different agents the same list has different IDs, so it is
                            // matched by title and parent web URL; on the same agent the ID is
                            // enough.
                            if (_compare._agentType == AgentType.DifferentAgent)
                            {
                                lstproperties = _compare.compareDataModelList.Select(lst => new ListProperty
                                {
                                    Title = lst.Title,
                                    Url = lst.ParentWebUrl
                                }).ToList();
                            }
                            else
                            {
                                lstproperties = _compare.compareDataModelList.Select(lst => new ListProperty
                                {
                                    Id = lst.ID
                                }).ToList();
                            }

                            foreach (var lstproperty in lstproperties)
                            {
                                bool count = false;
                                if (_compare._agentType == AgentType.DifferentAgent)
                                {
                                    // Scope 3 matches by title alone. For example, lists "Docs" at
                                    // /a and "Docs" at /b give one key at scope 3 and two keys
                                    // otherwise; at scope 3 the kept key carries the URL of
                                    // whichever list came first.
                                    if (_compare._settings[0].Scope == 3)
                                    {
                                        count = lstmergelists.Where(m => m.Title == lstproperty.Title).Count() > 0 ? true : false;
                                    }
                                    else
                                    {
                                        count = lstmergelists.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count() > 0 ? true : false;
                                    }
                                }
                                else
                                {
                                    count = lstmergelists.Where(m => m.Id == lstproperty.Id).Count() > 0 ? true : false;
                                }
                                // Only the first list seen for a key is kept, so later duplicates
                                // from other jobs add nothing.
                                if (!count)
                                {
                                    lstmergelists.Add(lstproperty);
                                }

                            }
                            // Filled after the keys are built; its order is the order of
                            // compareDataModelList restricted to the primary job.
                            lstlists.AddRange(_compare.compareDataModelList.Where(lst => lst.JobId == primaryJobID));
                        }
                        // Each key in this set drives one pass that writes the source and target
                        // rows for that list.
                        var pklistidtitle = new HashSet<ListProperty>(lstmergelists);
                        lstmergelists = null;
                        foreach (var listproperty in pklistidtitle)
                        {
                            List<List> CompareLists = new List<List>();
                            var listposition = 0;
                                                        
                            if (_compare._agentType == AgentType.DifferentAgent)
                            {
                                if (_compare._settings[0].Scope == 3)
                                {
                                    // listposition is the index of the key's list within the
                                    // primary job's lists, or -1 when the primary job has no such
                                    // list; -1 later suppresses both the source row and the
                                    // difference.
                                    listposition = lstlists.FindIndex(m => m.Title == listproperty.Title);
                                }
                                else
                                {
                                    listposition = lstlists.FindIndex(lst => lst.Title == listproperty.Title && lst.ParentWebUrl == listproperty.Url);
                                }
                            }
                            else

                            {
                                listposition = lstlists.FindIndex(lst => lst.ID == listproperty.Id);
                            }
                            if (_compare._agentType == AgentType.DifferentAgent)
                            {
                                if (_compare._settings[0].Scope == 3)
                                {
                                    // CompareLists holds the matching list from every job, in
                                    // compareDataModelList order, so its first entry is not
                                    // necessarily the primary job's list.
                                    CompareLists.AddRange(_compare.compareDataModelList.Where(lst =>  lst.Title == listproperty.Title).ToList());
                                }
                                else
                                {
                                    CompareLists.AddRange(_compare.compareDataModelList.Where(lst => lst.Title == listproperty.Title && lst.ParentWebUrl == listproperty.Url).ToList());
                                }
                            }
                            else
                            {
                                CompareLists.AddRange(_compare.compareDataModelList.Where(lst => lst.ID == listproperty.Id).ToList());
                            }

                            foreach (var jobListitems in CompareLists)
                            {
                                // A list is processed once for each node whose job matches it;
                                // lists whose job has no node are skipped.
                                foreach (var treenodeInfo in _compare.nodeInfoList)
                                {
                                    if (jobListitems.JobId != treenodeInfo.JobId)
                                    {
                                        continue;
                                    }
                                    List<string> usercustomactions = new List<string>();
                                    // Lists whose ListUserCustomActions is null add no keys.
                                    if (jobListitems.ListUserCustomActions != null)
                                    {
                                        // Keys come from every job's copy of the list, so an
                                        // action present in only one job still gets a pass; the
                                        // HashSet below removes repeats, such as the same title in
                                        // the primary and a target.
                                        foreach (List wst in CompareLists.Where(l => l.ListUserCustomActions != null))
                                        {
                                            if (_compare._agentType == AgentType.DifferentAgent)
                                            {
                                                usercustomactions.AddRange(wst.ListUserCustomActions.Select(item => item.Title).ToList());
                                            }
                                            else
                                            {
                                                usercustomactions.AddRange(wst.ListUserCustomActions.Select(item => item.Id).ToList());
                                            }
                                        }
                                    }

                                    // With the same agent, keys are action IDs; with different
                                    // agents, they are titles, matching how the lists themselves
                                    // were keyed.
                                    var pkusercustomactions = new HashSet<string>(usercustomactions);
                                    usercustomactions = null;
                                    foreach (var usercustomactionitem in pkusercustomactions)
                                    {
                                        // Rows are written only while handling the first list in
                                        // CompareLists (a reference comparison), so each action
                                        // key is written once per list key even though every copy
                                        // of the list builds the same key set.
                                        if (jobListitems == CompareLists[0])
                                        {
                                            // One source entity and one source action are shared
                                            // by every target in the loop below, which lets each
                                            // target link back to the source row saved for this
                                            // key.
                                            CompareSourceUserCustomAction Compareusercustomaction = new CompareSourceUserCustomAction();
                                            var Compareusercustomactionname = new UserCustomAction();
                                            // Ordering by JobId != primaryJobID puts false first,
                                            // so the primary job's list is handled before any
                                            // target and the source action is known when targets
                                            // are compared; the other lists keep their order.
                                            foreach (var listitem in CompareLists.OrderBy(l => l.JobId != primaryJobID))
                                            {
                                                foreach (var treenode in _compare.nodeInfoList)
                                                {
                                                    if (treenode.JobId != listitem.JobId)
                                                    {
                                                        continue;
                                                    }
                                                    // The source side is filled only from the primary
                                                    // node and only when the primary job actually has
                                                    // this list.
                                                    if (treenode.IsPrimary && listposition != -1)
                                                    {
                                                        var listusercustomactionPosition = 0;
                                                        if (_compare._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // FirstOrDefault gives null when the primary list
                                                            // lacks this action, and the ?. gives null when the
                                                            // list has no action collection; both leave no
                                                            // source to compare against.
                                                            Compareusercustomactionname = lstlists[listposition].ListUserCustomActions?.Where(m => m.Title == usercustomactionitem).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            Compareusercustomactionname = lstlists[listposition].ListUserCustomActions?.Where(m => m.Id == usercustomactionitem).FirstOrDefault();
                                                        }
                                                        if (_compare._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // The position also requires the action's list to
                                                            // have the same parent web URL as the first list in
                                                            // CompareLists; -1 (not found or no collection)
                                                            // skips the source row while the source action
                                                            // itself stays set.
                                                            listusercustomactionPosition = lstlists[listposition].ListUserCustomActions?.FindIndex(m => m.Title == usercustomactionitem && m.List.ParentWebUrl == jobListitems.ParentWebUrl) ?? -1;
                                                        }
                                                        else
                                                        {
                                                            listusercustomactionPosition = lstlists[listposition].ListUserCustomActions?.FindIndex(m => m.Id == usercustomactionitem && m.List.ParentWebUrl == jobListitems.ParentWebUrl) ?? -1;
                                                        }
                                                        if (!listusercustomactionPosition.Equals(-1))
                                                        {
                                                            var listurl = "";
                                                            // List URL format: ParentWebUrl "/", RootFolder
                                                            // "Shared Documents", Title "Docs" gives "Shared
                                                            // Documents[Docs]"; ParentWebUrl "/sites/hr",
                                                            // RootFolder "Lists/Tasks", Title "Tasks" gives
                                                            // "/sites/hr/Lists/Tasks [Tasks]".
                                                            if (listitem.ParentWebUrl == "/")
                                                            {
                                                                listurl = string.Format("{0}[{1}]", listitem.RootFolder, listitem.Title);
                                                            }
                                                            else
                                                            {
                                                                listurl = string.Format("{0}/{1} [{2}]", listitem.ParentWebUrl, listitem.RootFolder, listitem.Title);
                                                            }

                                                            Compareusercustomaction.jobId = listitem.JobId;
                                                            Compareusercustomaction.ListId = listitem.ID;
                                                            Compareusercustomaction.ListName = listitem.Title;
                                                            Compareusercustomaction.ListUrl = listurl;
                                                            Compareusercustomaction.ListUniqueId = listitem.uniqueId;
                                                            Compareusercustomaction.UserCustomActionId = Compareusercustomactionname.Id;
                                                            Compareusercustomaction.UserCustomActionUniqueId = Compareusercustomactionname.uniqueId;
                                                            Compareusercustomaction.UserCustomActionName = Compareusercustomactionname.Title;
                                                            Compareusercustomaction.ParentWebUrl = listitem.ParentWebUrl;
                                                            Compareusercustomaction.ImageUrl = listitem.ImageUrl;
                                                            context.SourceListUserCustomActions.Add(Compareusercustomaction);
                                                            // Saving right away gives the source row its stored
                                                            // state before the targets that point to it are
                                                            // added; the first save here also applies the
                                                            // removals queued at the start.
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }
                                                    // These are created before the primary check so that
                                                    // each target job starts from a null difference list
                                                    // and a fresh entity.
                                                    List<string> usercustomactiondifferenceproperties = null;
                                                    var Compareusercustomactiondifferences = new CompareTargetUserCustomAction();
                                                    var targetusercustomactionname = new UserCustomAction();
                                                    // The primary job is only a source, so it never gets
                                                    // a target row.
                                                    if (treenode.IsPrimary)
                                                    {
                                                        continue;
                                                    }
                                                    if (_compare._agentType == AgentType.DifferentAgent)
                                                    {
                                                        // The target action is looked up by the same key as
                                                        // the source: title across agents, ID on one agent;
                                                        // null when this job's list lacks it.
                                                        targetusercustomactionname = listitem.ListUserCustomActions?.Where(m => m.Title == usercustomactionitem).FirstOrDefault();
                                                    }
                                                    else
                                                    {
                                                        targetusercustomactionname = listitem.ListUserCustomActions?.Where(m => m.Id == usercustomactionitem).FirstOrDefault();
                                                    }
                                                    // A difference is computed only when the primary has
                                                    // the list and the action; otherwise the difference
                                                    // list stays null and no Flag is set below.
                                                    if (listposition != -1 && Compareusercustomactionname != null)
                                                    {
                                                        var targetusercustomaction = new UserCustomActionViewModel(Compareusercustomactionname);
                                                        var sourceusercustomeraction = new UserCustomActionViewModel(targetusercustomactionname);
                                                        // GetDifference is called on the view model of the
                                                        // primary's action with the target's view model as
                                                        // argument; its result is the list of property names
                                                        // used for Difference and Flag.
                                                        usercustomactiondifferenceproperties = targetusercustomaction.GetDifference(sourceusercustomeraction);
                                                    }
                                                    // A job without this action gets no target row, even
                                                    // when a difference was computed for it.
                                                    if (targetusercustomactionname == null)
                                                    {
                                                        continue;
                                                    }
                                                    var targetlisturl = "";
                                                    if (listitem.ParentWebUrl == "/")
                                                    {
                                                        targetlisturl = string.Format("{0}[{1}]", listitem.RootFolder, listitem.Title);
                                                    }
                                                    else
                                                    {
                                                        targetlisturl = string.Format("{0}/{1} [{2}]", listitem.ParentWebUrl, listitem.RootFolder, listitem.Title);
                                                    }
                                                    Compareusercustomactiondifferences.jobId = listitem.JobId;
                                                    Compareusercustomactiondifferences.ListId = listitem.ID;
                                                    Compareusercustomactiondifferences.ListName = listitem.Title;
                                                    Compareusercustomactiondifferences.ListUrl = targetlisturl;
                                                    Compareusercustomactiondifferences.ListUniqueId = listitem.uniqueId;
                                                    Compareusercustomactiondifferences.UserCustomActionId = targetusercustomactionname.Id;
                                                    Compareusercustomactiondifferences.UserCustomActionUniqueId = targetusercustomactionname.uniqueId;
                                                    Compareusercustomactiondifferences.UserCustomActionName = targetusercustomactionname.Title;
                                                    Compareusercustomactiondifferences.ParentWebUrl = listitem.ParentWebUrl;
                                                    Compareusercustomactiondifferences.ImageUrl = listitem.ImageUrl;

                                                    // The target links to the shared source entity only
                                                    // when a source action was found and its uniqueId is
                                                    // non-zero; otherwise SourceUserCustomAction is left
                                                    // unset.
                                                    if (Compareusercustomactionname != null && Compareusercustomactionname.uniqueId != 0)
                                                    {
                                                        Compareusercustomactiondifferences.SourceUserCustomAction = Compareusercustomaction;
                                                    }
                                                    var columndifferenceproperty = "";
                                                    if (usercustomactiondifferenceproperties != null)
                                                    {
                                                        foreach (var differenceproperty in usercustomactiondifferenceproperties)
                                                        {
                                                            // Joins the names with a trailing comma, for example
                                                            // ["Title", "Location"] becomes "Title,Location,";
                                                            // the Substring below drops the last comma to give
                                                            // "Title,Location".
                                                            columndifferenceproperty = columndifferenceproperty + differenceproperty + ",";
                                                        }
                                                    }
                                                    // An empty or null difference list leaves Difference
                                                    // unset instead of storing an empty string.
                                                    if (columndifferenceproperty != "")
                                                    {
                                                        var finalstring = columndifferenceproperty.Substring(0, columndifferenceproperty.Length - 1);
                                                        Compareusercustomactiondifferences.Difference = finalstring;
                                                    }
                                                    // Flag is "Different" for one or more differing
                                                    // properties and "Same" for none; when no difference
                                                    // was computed it is not assigned at all.
                                                    if (usercustomactiondifferenceproperties != null)
                                                    {
                                                        if (usercustomactiondifferenceproperties.Count > 0)
                                                        {
                                                            Compareusercustomactiondifferences.Flag = "Different";
                                                        }
                                                        else
                                                        {
                                                            Compareusercustomactiondifferences.Flag = "Same";
                                                        }
                                                    }
                                                    context.TargetListUserCustomActions.Add(Compareusercustomactiondifferences);
                                                    // Each target is saved as soon as it is built, so
                                                    // rows written before an exception stay saved.
                                                    await context.SaveChangesAsync();
                                                }
                                            }
                                        }

                                    }
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Any failure ends the whole comparison at that point; rows already saved
                        // remain and the rest are not written.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", e);
                    }
                    finally
                    {
                        // Flushes whatever is still pending, including the removals from the start
                        // when no row was saved, and runs whether or not an exception was logged.
                        context.SaveChanges();
                        // The user custom action node type is registered after the save, on
                        // success and after a logged error alike.
                        _compare.dictionarynodes.Add(SPTreeNodeType.Usercustomaction, "User Custom Actions");
                    }
                }
            }
        }
    }
}
