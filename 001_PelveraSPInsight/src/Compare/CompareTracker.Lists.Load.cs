/*
 * Rebuilds the list-comparison tables in the database from the tracker's in-memory list data. Load
 * first clears every stored source and target list row, then groups the lists of all jobs by a
 * matching key: title, title plus parent web URL, or list ID, depending on the agent type and
 * scope. In each group, the list belonging to the primary node's job becomes the source row. Lists
 * from non-primary jobs become target rows that carry a difference summary and a Same or Different
 * flag. When the scope setting is 3, TrackChanges runs after the context is closed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

using Pelvera.Windows.Application.Logging;

using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Data.Entity;
using System.Data.SqlClient;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Local Implementation Classes

        internal partial class LocalCompareWebLevel : ITracker, IDisposable
        {
            /// <summary>
            /// Owning tracker; node info, the list data, settings, the agent type and the node
            /// dictionary are all read or written through it.
            /// </summary>
            CompareTracker trackerBase;
            public LocalCompareWebLevel(CompareTracker trackerBase)
            {
                this.trackerBase = trackerBase;
            }

            public void Dispose()
            {

            }

            #region ITracker methods

            /// <summary>
            /// Reads trackerBase._settings[0] in several places, so at least one setting must
            /// exist. Each source and target row is saved as soon as it is built, and errors are
            /// logged rather than rethrown, so a failure partway through leaves the rows already
            /// saved in place.
            /// </summary>
            public async Task Load()
            {
                using (SharePointContext context = new SharePointContext(this.trackerBase.DBConnectionString.GetConnectionString()))
                {
                    try
                    {

                        #region Tracking Changes in SubWeb
                        // These deletions are only staged here. They are committed by the first
                        // SaveChangesAsync, or by the SaveChanges in the finally block when no row
                        // is added or an exception ends the loop early.
                        context.SourceLists.RemoveRange(context.SourceLists);
                        context.TargetLists.RemoveRange(context.TargetLists);
                        // Job of the first primary node; FirstOrDefault gives the type's default
                        // value when no node is primary, and the source-list filter below then
                        // matches only lists with that default JobId.
                        var srcJob = this.trackerBase.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();

                        List<List> lists = new List<List>();

                        // Collects one matching key per distinct list across all jobs, so lists
                        // from different jobs that share a key are handled together as one group.
                        List<ListProperty> o1 = new List<ListProperty>();

                        if (this.trackerBase.compareDataModelList != null)
                        {
                            IEnumerable<ListProperty> selected;
                            // With different agents, lists in different jobs are matched by title
                            // and parent web URL, since IDs need not agree; otherwise they are
                            // matched by ID alone.
                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                selected = this.trackerBase.compareDataModelList.Select((lst) => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl });
                            }
                            else
                            {
                                selected = this.trackerBase.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID });
                            }


                            foreach (var lstproperty in selected)
                            {

                                bool exists = false;

                                if (this.trackerBase._agentType == AgentType.DifferentAgent)
                                {
                                    // At scope 3 only the title counts, so two lists with the same
                                    // title under different parent webs collapse into one key.
                                    if (this.trackerBase._settings[0].Scope == 3)
                                    {
                                        exists = (o1.Where(m => m.Title == lstproperty.Title).Count()) > 0 ? true : false;
                                    }
                                    else
                                    {
                                        exists = (o1.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count()) > 0 ? true : false;
                                    }
                                }
                                else
                                {
                                    // This branch ignores scope; any two lists with equal ID share
                                    // a key.
                                    exists = (o1.Where(m => m.Id == lstproperty.Id).Count()) > 0 ? true : false;
                                }

                                if (!exists)
                                {
                                    o1.Add(lstproperty);
                                }
                            }

                            // Only lists from the primary node's job are candidates for the source
                            // side of each group.
                            lists.AddRange(this.trackerBase.compareDataModelList.Where(w => w.JobId == srcJob));
                        }

                        // Any further collapsing here depends on how ListProperty defines
                        // equality; the keys were already de-duplicated by the loop above.
                        HashSet<ListProperty> uniqueLists = new HashSet<ListProperty>(o1);
                        o1 = null;

                        foreach (var value in uniqueLists)
                        {
                            // One source row object is shared by every list in the group, so each
                            // target row in the group can point to the same source.
                            CompareSourceList sList = new CompareSourceList();

                            // Position of the group's source-job list, found with the same key
                            // rule as above; -1 means the primary job has no list with this key.
                            int index = -1;
                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                if (this.trackerBase._settings[0].Scope == 3)
                                {
                                    index = lists.FindIndex(item => item.Title == value.Title);
                                }
                                else
                                {
                                    index = lists.FindIndex(item => item.Title == value.Title && item.ParentWebUrl == value.Url);
                                }
                            }
                            else
                            {
                                index = lists.FindIndex(item => item.ID == value.Id);
                            }


                            // Every list from every job that shares this key, source-job list
                            // included; each one is then checked against each node.
                            List<List> scandList = new List<List>();
                            if (this.trackerBase._agentType == AgentType.DifferentAgent)
                            {
                                if (this.trackerBase._settings[0].Scope == 3)
                                {
                                    scandList.AddRange(this.trackerBase.compareDataModelList.Where(w => w.Title == value.Title).ToList<List>());
                                }
                                else
                                {
                                    scandList.AddRange(this.trackerBase.compareDataModelList.Where(w => w.Title == value.Title && w.ParentWebUrl == value.Url).ToList<List>());
                                }
                            }
                            else
                            {
                                scandList.AddRange(this.trackerBase.compareDataModelList.Where(w => w.ID == value.Id).ToList<List>());
                            }
                            foreach (List lmain in scandList)
                            {
                                // Stays a fresh, empty List when index is -1; otherwise it is
                                // replaced by the source-job list inside the node loop.
                                List existingList = new List();

                                #region Target Source List

                                foreach (var item in this.trackerBase.nodeInfoList)
                                {
                                    if (!index.Equals(-1))
                                    {
                                        existingList = lists[index];
                                        // The source row is written only for the list that matches
                                        // the source-job entry under ==, from a job owned by a
                                        // primary node.
                                        if (existingList == lmain && lmain.JobId == item.JobId && item.IsPrimary)
                                        {
                                            //Initializing Source List
                                            string url = "";
                                            // Display URL examples: a list with ParentWebUrl "/",
                                            // RootFolder "Docs" and Title "Documents" gives
                                            // "Docs[Documents]". Under "/sites/hr" it gives "Docs
                                            // [Documents]" at scope 3 and "/sites/hr/Docs
                                            // [Documents]" at other scopes.
                                            if (this.trackerBase._settings[0].Scope == 3)
                                            {
                                                if (lmain.ParentWebUrl == "/")
                                                {
                                                    url = string.Format("{0}[{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                                else
                                                {
                                                    url = string.Format("{0} [{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                            }
                                            else
                                            {
                                                if (lmain.ParentWebUrl == "/")
                                                {
                                                    url = string.Format("{0}[{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                                else
                                                {
                                                    url = string.Format("{0}/{1} [{2}]", lmain.ParentWebUrl, lmain.RootFolder, lmain.Title);
                                                }
                                            }

                                            sList.Url = url;
                                            sList.ListId = existingList.ID;
                                            sList.Title = existingList.Title;
                                            sList.ListUniqueId = existingList.uniqueId;
                                            sList.jobId = existingList.JobId;
                                            sList.ParentWebUrl = existingList.ParentWebUrl;
                                            sList.ImageUrl = existingList.ImageUrl;
                                            context.SourceLists.Add(sList);
                                            // Saved at once, so the staged deletions of old rows
                                            // are committed before this first insert is written.
                                            await context.SaveChangesAsync();
                                        }
                                    }
                                    // Only lists whose job belongs to the current node go on;
                                    // primary nodes never produce a target row.
                                    if (lmain.JobId == item.JobId)
                                    {
                                        ComparisonDetails detail = new ComparisonDetails();
                                        detail.Type = SPTreeNodeType.Lists;

                                        CompareTargetList tList = new CompareTargetList();

                                        #region Target Source List
                                        /*********** Target ***************/

                                        if (!item.IsPrimary)
                                        {
                                            // Differences are computed only when a source-job list
                                            // exists for the key; otherwise detail.differences
                                            // stays null, and Difference and Flag are left unset
                                            // below.
                                            if (!index.Equals(-1))
                                            {
                                                var tgt = new Pelvera.SPInsight.Core.Models.ViewModels.ListViewModel(existingList);
                                                var src = new Pelvera.SPInsight.Core.Models.ViewModels.ListViewModel(lmain);
                                                detail.differences = Core.Models.ViewModels.ListViewModelExtension.GetDifference(tgt, src);
                                            }


                                            // Uses the same URL rules as the source row, so
                                            // matching source and target entries display alike.
                                            var tUrl = "";
                                            if (this.trackerBase._settings[0].Scope == 3)
                                            {
                                                if (lmain.ParentWebUrl == "/")
                                                {
                                                    tUrl = string.Format("{0}[{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                                else
                                                {
                                                    tUrl = string.Format("{0} [{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                            }
                                            else
                                            {
                                                if (lmain.ParentWebUrl == "/")
                                                {
                                                    tUrl = string.Format("{0}[{1}]", lmain.RootFolder, lmain.Title);
                                                }
                                                else
                                                {
                                                    tUrl = string.Format("{0}/{1} [{2}]", lmain.ParentWebUrl, lmain.RootFolder, lmain.Title);
                                                }
                                            }

                                            tList.Url = tUrl;
                                            tList.ListId = lmain.ID;
                                            tList.Title = lmain.Title;
                                            tList.ListUniqueId = lmain.uniqueId;
                                            tList.jobId = lmain.JobId;
                                            tList.ParentWebUrl = lmain.ParentWebUrl;
                                            tList.ImageUrl = lmain.ImageUrl;


                                            detail.UniqueId = lmain.uniqueId;
                                            detail.JobId = lmain.JobId;
                                            // Links the target to the group's shared source row
                                            // only when a source-job list was found with a nonzero
                                            // uniqueId; the fresh List used when index is -1 is
                                            // tested the same way.
                                            if (existingList != null && existingList.uniqueId != 0)
                                            {
                                                tList.SourceList = sList;
                                            }

                                            // Joins the differences with commas and then drops the
                                            // trailing comma. For example, "Title" and
                                            // "Versioning" become "Title,Versioning," and then
                                            // "Title,Versioning"; an empty list leaves the string
                                            // empty, so Difference is not set.
                                            string strDifference = "";
                                            if (detail.differences != null)
                                            {
                                                foreach (var dif in detail.differences)
                                                {
                                                    strDifference = strDifference + dif + ",";
                                                }
                                            }
                                            if (strDifference != "")
                                            {
                                                var len = strDifference.Substring(0, strDifference.Length - 1);
                                                tList.Difference = len;
                                            }

                                            // Different means at least one difference was found,
                                            // and Same means the comparison ran with an empty
                                            // result; no comparison leaves Flag unset.
                                            if (detail.differences != null)
                                            {
                                                if (detail.differences.Count > 0)
                                                {
                                                    tList.Flag = "Different";
                                                }
                                                else
                                                {
                                                    tList.Flag = "Same";
                                                }
                                            }

                                            context.TargetLists.Add(tList);
                                            await context.SaveChangesAsync();
                                        }

                                        #endregion
                                    }
                                }
                                #endregion
                            }

                        }

                        #endregion

                    }
                    catch (Exception exe)
                    {
                        // Errors are logged and swallowed, so callers see a normal completion even
                        // when only some rows were written.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", exe);
                    }
                    finally
                    {
                        try
                        {
                            // Commits anything still pending, including the clearing of old rows
                            // when no row was added. Its own failure is logged separately so that
                            // the node registration below still runs.
                            context.SaveChanges();
                        }
                        catch (Exception saveExe)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", saveExe);
                        }

                        // Registers the lists node in the tree dictionary whether or not loading
                        // succeeded.
                        trackerBase.dictionarynodes.Add(SPTreeNodeType.Lists, "Lists and Libraries");
                    }
                }

                // TrackChanges runs only at scope 3, after the database context has been disposed.
                if (this.trackerBase._settings[0].Scope == 3)
                {
                    this.TrackChanges();
                }
            }

            #endregion
        }

        #endregion Local Implementation Classes
    }
}
