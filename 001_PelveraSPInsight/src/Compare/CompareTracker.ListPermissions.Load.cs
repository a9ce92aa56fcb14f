/*
 * Rebuilds the stored list-permission comparison from the scan data held on `_form`. It clears
 * both the source and target permission tables. It then collects one key per distinct list: title
 * plus parent web URL, title alone for scope 3, or list ID when both agents are the same. For each
 * key it gathers the matching lists from every job and the union of their permission entries,
 * taking inherited entries from the ancestor web's unique site permissions. It then writes one
 * source row from the primary job and one target row per non-primary job, with a difference string
 * and a Same/Different flag. Errors are logged and swallowed, and the finally block saves and
 * registers the List Permission node either way.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    using Models = Pelvera.SPInsight.Core.Models;
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListPermissionTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Works in one context for the whole run, adding rows one at a time and saving after
            /// each, plus a final save in the finally block.
            /// </summary>
            public async System.Threading.Tasks.Task Load()
            {
                // The context is disposed when the using block ends, which is after the finally
                // block has saved and registered the node.
                using (SharePointContext spContext = new SharePointContext(_form.DBConnectionString.GetConnectionString()))
                {
                    // Any exception stops the load where it is. Rows already saved by earlier
                    // SaveChangesAsync calls remain stored, so a failed run can leave a partial
                    // result.
                    try
                    {
                        // Both tables are emptied so each Load replaces the previous comparison.
                        // The removals are only written by the next save call, which is the first
                        // row's SaveChangesAsync or the SaveChanges in finally.
                        spContext.SourceListPermissions.RemoveRange(spContext.SourceListPermissions);
                        spContext.TargetListPermissions.RemoveRange(spContext.TargetListPermissions);

                        // Takes the JobId of the first node marked IsPrimary; with no primary
                        // node, FirstOrDefault gives 0. This id selects sourceLists below and
                        // decides which lists are ordered first later.
                        int primaryJobID = _form.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                        // Holds only the primary job's lists. It is used to test whether the
                        // primary scan contains a given list at all.
                        List<Models.DataModels.List> sourceLists = new List<Models.DataModels.List>();

                        // Collects one key per distinct list across all jobs; only the fields used
                        // as the key are filled in.
                        List<ListProperty> srcListPermissionList = new List<ListProperty>();

                        // With no comparison data, no keys are collected, the main loop below does
                        // not run, and only the finally block acts.
                        if (_form.compareDataModelList != null)
                        {
                            List<ListProperty> uniquelists;
                            // With different agents, a list is keyed by Title and ParentWebUrl,
                            // stored in Url; otherwise only the ID is used. Every later match uses
                            // the same choice.
                            if (_form._agentType == AgentType.DifferentAgent)
                            {
                                uniquelists = _form.compareDataModelList.Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            }
                            else
                            {
                                uniquelists = _form.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID }).ToList();
                            }

                            // Quadratic de-duplication that keeps the first occurrence of each
                            // key. Example: lists titled Docs at /a, /b and /a give one key under
                            // scope 3 and two keys, /a and /b, under other scopes.
                            foreach (var lstproperty in uniquelists)
                            {
                                bool exists = false;
                                if (_form._agentType == AgentType.DifferentAgent)
                                {
                                    // Scope 3 treats lists with the same title as duplicates
                                    // across webs; other scopes de-duplicate by title and parent
                                    // web URL.
                                    if (_form._settings[0].Scope == 3)
                                        exists = srcListPermissionList.Where(x => x.Title == lstproperty.Title).Count() > 0;
                                    else
                                        exists = srcListPermissionList.Where(x => x.Title == lstproperty.Title && x.Url == lstproperty.Url).Count() > 0;
                                }
                                else
                                {
                                    // With the same agent, lists from different jobs that share an
                                    // ID collapse into one key.
                                    exists = srcListPermissionList.Where(x => x.Id == lstproperty.Id).Count() > 0;
                                }
                                if (!exists) srcListPermissionList.Add(lstproperty);
                            }

                            // Only lists whose JobId equals the primary job's id are kept here.
                            sourceLists.AddRange(_form.compareDataModelList.Where(lst => lst.JobId == primaryJobID));
                        }

                        // The HashSet relies on ListProperty equality; without an override it compares
                        // references and removes nothing beyond the loop above.
                        var uniqueSourceLists = new HashSet<ListProperty>(srcListPermissionList);
                        srcListPermissionList = null;

                        // Each pass handles one distinct list and writes all rows for it.
                        foreach (var value in uniqueSourceLists)
                        {
                            List<Models.DataModels.List> primaryListPermissions = new List<Models.DataModels.List>();

                            // Becomes -1 when the primary job has no list with this key. That
                            // value stops both the source row and the difference calculation
                            // further down.
                            int indexOfPrimaryListPermission = 0;
                            if (_form._agentType == AgentType.DifferentAgent)
                            {
                                if (_form._settings[0].Scope == 3)
                                {
                                    // Scope 3 matches on title alone, the key the de-duplication
                                    // above kept.
                                    indexOfPrimaryListPermission = sourceLists.FindIndex(m => m.Title == value.Title);
                                }
                                else
                                {
                                    // Uses the same title and URL key as the de-duplication, so a
                                    // key matches the primary copy of that list when one exists.
                                    indexOfPrimaryListPermission = sourceLists.FindIndex(m => m.Title == value.Title && m.ParentWebUrl == value.Url);
                                }
                            }
                            else
                            {
                                // With the same agent, the match is by list ID only.
                                indexOfPrimaryListPermission = sourceLists.FindIndex(m => m.ID == value.Id);
                            }

                            // Unlike sourceLists, this gathers the matching lists from every job,
                            // in the order of compareDataModelList.
                            if (_form._agentType == AgentType.DifferentAgent)
                            {
                                if (_form._settings[0].Scope == 3)
                                {
                                    // Scope 3 gathers every list with this title, whichever web it
                                    // sits in.
                                    primaryListPermissions.AddRange(_form.compareDataModelList.Where(m => m.Title == value.Title).ToList());
                                }
                                else
                                {
                                    primaryListPermissions.AddRange(_form.compareDataModelList.Where(m => m.Title == value.Title && m.ParentWebUrl == value.Url).ToList());
                                }
                            }
                            else
                            {
                                primaryListPermissions.AddRange(_form.compareDataModelList.Where(m => m.ID == value.Id).ToList());
                            }

                            // Loops over every matching list and every node with the same JobId.
                            // Rows are only written for the first matching list (see the check
                            // further down), so the key collection is repeated but the output is
                            // not.
                            foreach (var item in primaryListPermissions)
                            {
                                int scannedJobCount = 0;

                                foreach (var job in _form.nodeInfoList)
                                {
                                    // Only the node belonging to this list's job goes further.
                                    if (item.JobId == job.JobId)
                                    {
                                        // Gathers the permission keys of every matching list
                                        // across jobs. An entry present only in a target scan
                                        // therefore still gets a target row.
                                        List<string> srcUniqueListPermissionList = new List<string>();
                                        // When this list has no permission data, the key set stays
                                        // empty and no rows are written for it.
                                        if (item.ListPermissions != null)
                                        {
                                            // Reads every job's copy of the list, not just the
                                            // current item, so the union covers all scans.
                                            foreach (var propertyLstPermission in primaryListPermissions.Where(l => l.ListPermissions != null))
                                            {
                                                Models.DataModels.List compareSourceList = new Models.DataModels.List();
                                                // Takes the uniqueId of the first entry. The two
                                                // lookups below therefore read the Type and
                                                // UniqueAncestor of that same first entry. With an
                                                // empty collection, uniqueId is 0, Type is null, and
                                                // the list is used as it is.
                                                int uniqueId = propertyLstPermission.ListPermissions.Select(m => m.uniqueId).FirstOrDefault();

                                                string permissionType = (from p in propertyLstPermission.ListPermissions where p.uniqueId == uniqueId select p.Type).FirstOrDefault();

                                                string uniqueAncestor = (from p in propertyLstPermission.ListPermissions where p.uniqueId == uniqueId select p.UniqueAncestor).FirstOrDefault();

                                                int jobId = propertyLstPermission.JobId;

                                                // An inherited list has its entries replaced by the
                                                // Unique site permissions of the web, in the same
                                                // job, whose Url equals the list's UniqueAncestor.
                                                if (permissionType == "Inherited")
                                                {
                                                    var web = _form.compareDataModelWebs.Where(m => m.JobId == jobId && m.Url == uniqueAncestor).FirstOrDefault();

                                                    var listPermissions = web.SitePermissions.Where(m => m.Type == "Unique").ToList();

                                                    // A fresh list object is built so the scanned list
                                                    // itself is not changed. If the web has no Unique
                                                    // entries, the collection stays empty.
                                                    compareSourceList.ListPermissions = new List<Models.DataModels.ListPermission>();

                                                    foreach (var secListPermission in listPermissions)
                                                    {
                                                        var secCompareSourceList = new Models.DataModels.ListPermission();

                                                        secCompareSourceList.Name = secListPermission.Name;
                                                        secCompareSourceList.Id = secListPermission.Id;
                                                        secCompareSourceList.AccountType = secListPermission.AccountType;
                                                        secCompareSourceList.GroupDescription = secListPermission.GroupDescription;
                                                        secCompareSourceList.PermissionLevel = secListPermission.PermissionLevel;

                                                        // JobId and ID are set inside the loop, so they are
                                                        // only filled when at least one entry is copied.
                                                        compareSourceList.JobId = propertyLstPermission.JobId;
                                                        compareSourceList.ID = propertyLstPermission.ID;

                                                        compareSourceList.ListPermissions.Add(secCompareSourceList);
                                                    }
                                                }
                                                else
                                                    compareSourceList = propertyLstPermission;

                                                // Keys are permission names with different agents
                                                // and permission Ids with the same agent. They must
                                                // match the lookups used when writing rows.
                                                if (_form._agentType == AgentType.DifferentAgent)
                                                {
                                                    srcUniqueListPermissionList.AddRange(compareSourceList.ListPermissions.Select(m => m.Name).ToList());
                                                }
                                                else
                                                {
                                                    srcUniqueListPermissionList.AddRange(compareSourceList.ListPermissions.Select(m => m.Id).ToList());
                                                }
                                            }
                                        }

                                        // Removes duplicate keys with ordinal, case-sensitive
                                        // comparison. Example: Owners found in two jobs becomes
                                        // one key, but Owners and owners stay two keys.
                                        var uniqueSrcPermissionList = new HashSet<string>(srcUniqueListPermissionList);
                                        srcUniqueListPermissionList = null;

                                        foreach (var unqItem in uniqueSrcPermissionList)
                                        {
                                            // Only the first matching list writes rows for each
                                            // key, so each permission entry is written once per
                                            // job rather than once per matching list.
                                            if (item != primaryListPermissions[0])
                                                continue;

                                            // One source row object per key. It is filled only
                                            // when the primary job holds the entry.
                                            CompareSourceListPermission CompareSourceListPermission = new CompareSourceListPermission();

                                            // Reset for each key. It stays null when the primary
                                            // list lacks this entry, which disables both the
                                            // difference calculation and the link to the source
                                            // row.
                                            Models.DataModels.ListPermission listPermission = null;

                                            // Sorting on JobId != primaryJobID puts false first,
                                            // so the primary job's list is handled first. This
                                            // sets listPermission before any target list is
                                            // compared against it. OrderBy is stable, so the other
                                            // jobs keep their original order.
                                            foreach (var propertyLstPermission in primaryListPermissions.Where(l => l.ListPermissions != null).OrderBy(l => l.JobId != primaryJobID))
                                            {
                                                Models.DataModels.List compareSourceList = new Models.DataModels.List();
                                                int uniqueId = propertyLstPermission.ListPermissions.Select(m => m.uniqueId).FirstOrDefault();

                                                string permissionType = (from p in propertyLstPermission.ListPermissions where p.uniqueId == uniqueId select p.Type).FirstOrDefault();

                                                string uniqueAncestor = (from p in propertyLstPermission.ListPermissions where p.uniqueId == uniqueId select p.UniqueAncestor).FirstOrDefault();

                                                int jobId = propertyLstPermission.JobId;

                                                // Same inherited resolution as above. Here Title,
                                                // uniqueId, ParentWebUrl and ImageUrl are also
                                                // copied, because these fields go into the stored
                                                // rows.
                                                if (permissionType == "Inherited")
                                                {
                                                    var web = _form.compareDataModelWebs.Where(m => m.JobId == jobId && m.Url == uniqueAncestor).FirstOrDefault();

                                                    var listPermissions = web.SitePermissions.Where(m => m.Type == "Unique").ToList();

                                                    compareSourceList.ListPermissions = new List<Models.DataModels.ListPermission>();

                                                    foreach (var secListPermission in listPermissions)
                                                    {
                                                        var secCompareSourceList = new Models.DataModels.ListPermission();

                                                        secCompareSourceList.Name = secListPermission.Name;
                                                        secCompareSourceList.Id = secListPermission.Id;
                                                        secCompareSourceList.AccountType = secListPermission.AccountType;
                                                        secCompareSourceList.GroupDescription = secListPermission.GroupDescription;
                                                        secCompareSourceList.PermissionLevel = secListPermission.PermissionLevel;

                                                        compareSourceList.JobId = propertyLstPermission.JobId;
                                                        compareSourceList.ID = propertyLstPermission.ID;
                                                        compareSourceList.Title = propertyLstPermission.Title;
                                                        compareSourceList.uniqueId = propertyLstPermission.uniqueId;
                                                        compareSourceList.ParentWebUrl = propertyLstPermission.ParentWebUrl;
                                                        compareSourceList.ImageUrl = propertyLstPermission.ImageUrl;

                                                        compareSourceList.ListPermissions.Add(secCompareSourceList);
                                                    }
                                                }
                                                else
                                                    compareSourceList = propertyLstPermission;

                                                int indexOfTargetListPermission = 0;
                                                int index = 0;

                                                // Finds the node for this list's job. The node's
                                                // IsPrimary setting decides whether the list
                                                // produces the source row or a target row.
                                                foreach (var scanNode in _form.nodeInfoList)
                                                {

                                                    if (scanNode.JobId != compareSourceList.JobId) continue;

                                                    // A source row needs a primary node and a primary
                                                    // copy of the list; otherwise listPermission stays
                                                    // null for this key.
                                                    if (scanNode.IsPrimary && !indexOfPrimaryListPermission.Equals(-1))
                                                    {
                                                        indexOfTargetListPermission = 0;
                                                        if (_form._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // Different agents match the entry by name; same
                                                            // agent by Id, the keys gathered above.
                                                            listPermission = compareSourceList.ListPermissions.Where(p => p.Name == unqItem).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            // With the same agent, the entry is found by its Id,
                                                            // the key collected for this case.
                                                            listPermission = compareSourceList.ListPermissions.Where(p => p.Id == unqItem).FirstOrDefault();
                                                        }

                                                        if (_form._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // FindIndex uses the same key as the lookup just
                                                            // above, so -1 here means listPermission is null.
                                                            indexOfTargetListPermission = compareSourceList.ListPermissions.FindIndex(m => m.Name == unqItem);
                                                        }
                                                        else
                                                        {
                                                            indexOfTargetListPermission = compareSourceList.ListPermissions.FindIndex(m => m.Id == unqItem);
                                                        }

                                                        // No source row is written when the primary list
                                                        // lacks this permission entry.
                                                        if (!indexOfTargetListPermission.Equals(-1))
                                                        {
                                                            string listUrl = "";

                                                            // Builds the display URL. Example: parent / with
                                                            // RootFolder Shared Documents and Title Documents
                                                            // gives Shared Documents[Documents]. Parent
                                                            // /sites/hr gives /sites/hr/Shared Documents
                                                            // [Documents].
                                                            if (compareSourceList.ParentWebUrl == "/")
                                                                listUrl = string.Format("{0}[{1}]", compareSourceList.RootFolder, compareSourceList.Title);
                                                            else
                                                                listUrl = string.Format("{0}/{1} [{2}]", compareSourceList.ParentWebUrl, compareSourceList.RootFolder, compareSourceList.Title);

                                                            // The row records the list and the permission entry
                                                            // found by key, with the list's identifiers taken
                                                            // from the resolved list.
                                                            CompareSourceListPermission.jobId = compareSourceList.JobId;
                                                            CompareSourceListPermission.ListId = compareSourceList.ID;
                                                            CompareSourceListPermission.ListName = compareSourceList.Title;
                                                            CompareSourceListPermission.ListUrl = listUrl;
                                                            CompareSourceListPermission.ListUniqueId = compareSourceList.uniqueId;
                                                            CompareSourceListPermission.ListPermissionId = listPermission.Id;
                                                            CompareSourceListPermission.ListPermissionUniqueId = listPermission.uniqueId;
                                                            CompareSourceListPermission.ListPermissionName = listPermission.Name;
                                                            CompareSourceListPermission.ParentWebUrl = compareSourceList.ParentWebUrl;
                                                            CompareSourceListPermission.ImageUrl = compareSourceList.ImageUrl;
                                                            spContext.SourceListPermissions.Add(CompareSourceListPermission);
                                                            // Saved at once, before any target row for this key
                                                            // is created.
                                                            await spContext.SaveChangesAsync();
                                                        }
                                                    }

                                                    // Stays null unless a comparison runs; null leaves
                                                    // the Difference and Flag fields unset.
                                                    List<string> listDifference = null;
                                                    CompareTargetListPermission CompareTargetListPermission = new CompareTargetListPermission();

                                                    Models.DataModels.ListPermission targetListPermission = new Models.DataModels.ListPermission();

                                                    // Each non-primary node produces at most one target
                                                    // row per key.
                                                    if (!scanNode.IsPrimary)
                                                    {
                                                        if (_form._agentType == AgentType.DifferentAgent)
                                                        {
                                                            targetListPermission = compareSourceList.ListPermissions.Where(p => p.Name == unqItem).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            // With the same agent, the target entry is matched
                                                            // by Id against the same key as the source.
                                                            targetListPermission = compareSourceList.ListPermissions.Where(p => p.Id == unqItem).FirstOrDefault();
                                                        }

                                                        // A comparison runs only when the primary job has
                                                        // both the list and this entry.
                                                        if (!indexOfPrimaryListPermission.Equals(-1) && listPermission != null)
                                                        {
                                                            var sourcePermissionViewModelItem = new ListPermissionViewModel(listPermission);
                                                            var targetPermissionViewModelItem = new ListPermissionViewModel(targetListPermission);

                                                            // The returned entries are joined below into the
                                                            // Difference text, and their count decides the Flag.
                                                            listDifference = ListPermissionViewModelExtension.GetDifference(sourcePermissionViewModelItem, targetPermissionViewModelItem);
                                                        }

                                                        // A target row is written only when this job's list
                                                        // holds the entry; an entry missing from a target
                                                        // leaves no row for that job.
                                                        if (targetListPermission != null)
                                                        {

                                                            string listTargetUrl = "";

                                                            if (compareSourceList.ParentWebUrl == "/")
                                                                listTargetUrl = string.Format("{0}[{1}]", compareSourceList.RootFolder, compareSourceList.Title);
                                                            else
                                                                listTargetUrl = string.Format("{0}/{1} [{2}]", compareSourceList.ParentWebUrl, compareSourceList.RootFolder, compareSourceList.Title);

                                                            CompareTargetListPermission.jobId = compareSourceList.JobId;
                                                            CompareTargetListPermission.ListId = compareSourceList.ID;
                                                            CompareTargetListPermission.ListName = compareSourceList.Title;
                                                            CompareTargetListPermission.ListUrl = listTargetUrl;
                                                            CompareTargetListPermission.ListUniqueId = compareSourceList.uniqueId;
                                                            CompareTargetListPermission.ListPermissionId = targetListPermission.Id;
                                                            CompareTargetListPermission.ListPermissionUniqueId = targetListPermission.uniqueId;
                                                            CompareTargetListPermission.ListPermissionName = targetListPermission.Name;
                                                            CompareTargetListPermission.ParentWebUrl = compareSourceList.ParentWebUrl;
                                                            CompareTargetListPermission.ImageUrl = compareSourceList.ImageUrl;

                                                            // The target is linked only to a source row whose
                                                            // uniqueId is nonzero; this method never assigns
                                                            // that field itself.
                                                            if (listPermission != null)
                                                            {
                                                                if (CompareSourceListPermission.uniqueId != 0)
                                                                {
                                                                    CompareTargetListPermission.SourceListPermission = CompareSourceListPermission;
                                                                }
                                                            }

                                                            string diff = "";

                                                            if (listDifference != null)
                                                            {
                                                                // Joins the entries with commas. Example: A and B
                                                                // give A,B, and the trailing comma is removed below
                                                                // to give A,B.
                                                                foreach (var difference in listDifference)
                                                                {
                                                                    diff = diff + difference + ",";
                                                                }
                                                            }

                                                            // An empty or null difference leaves Difference
                                                            // unset rather than storing an empty string.
                                                            if (diff != "")
                                                            {
                                                                var difference = diff.Substring(0, diff.Length - 1);
                                                                CompareTargetListPermission.Difference = difference;
                                                            }

                                                            // Flag stays unset when no comparison ran or
                                                            // GetDifference returns null, so null is neither
                                                            // "Same" nor "Different".
                                                            if (listDifference != null)
                                                            {
                                                                // A non-empty list means at least one compared field
                                                                // differs.
                                                                if (listDifference.Count > 0)
                                                                    CompareTargetListPermission.Flag = "Different";
                                                                else
                                                                    CompareTargetListPermission.Flag = "Same";
                                                            }

                                                            spContext.TargetListPermissions.Add(CompareTargetListPermission);
                                                            // Each target row is saved as soon as it is built.
                                                            await spContext.SaveChangesAsync();
                                                        }
                                                    }
                                                    index++;
                                                }
                                            }
                                        }
                                    }
                                    scannedJobCount++;
                                }
                            }
                        }
                    }
                    catch (Exception ss)
                    {
                        // The exception is logged and not rethrown, so the caller sees the load
                        // finish normally.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ss);
                    }
                    finally
                    {
                        // Commits anything still pending. This includes the table clearing when no
                        // row was added, so an empty or failed run still removes the old
                        // comparison.
                        spContext.SaveChanges();
                        // Registers the List Permission node whether or not the load succeeded.
                        _form.dictionarynodes.Add(SPTreeNodeType.LstPermission, "List Permission");
                    }
                }
            }
        }
    }
}
