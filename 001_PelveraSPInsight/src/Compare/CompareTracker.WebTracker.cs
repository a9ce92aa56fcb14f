/*
 * Keeps a compare session's web-level results in step with the sites being compared, working only
 * on state held by the enclosing CompareTracker: its nodeInfoList of tree nodes, its
 * _compareDetails comparison records and the tree view's node data. Load gathers the webs of the
 * primary job, then, for each web id, either adds a missing-web result to the primary record and
 * the matching secondary records, or prunes such results and tree entries. TrackChanges walks
 * every comparison record and merges newly seen site content types into its source and target
 * collections. When attribute edits are allowed, it also trims the source relations and the job's
 * target data down to the UniqueIds both sides share, then copies edit flags onto the stored
 * results. Both methods rely on those lists being filled, and Load pairs nodeInfoList and
 * _compareDetails index by index.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Web = Pelvera.SPInsight.Core.Models.DataModels.Web;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Web-level tracker that reads and changes the parent CompareTracker's lists in place
        /// rather than keeping copies of its own.
        /// </summary>
        internal class WebTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Parent whose nodeInfoList, _compareDetails and SPTreeView are read and changed by
            /// both methods.
            /// </summary>
            CompareTracker tracker;

            public WebTracker(CompareTracker trackerBase)
            {
                tracker = trackerBase;
            }

            /// <summary>
            /// WebTracker holds no resources of its own, so Dispose has nothing to release.
            /// </summary>
            public void Dispose()
            {
            }

            /// <summary>
            /// Nothing runs in parallel here: each GetWebs call is awaited in turn before the
            /// per-id pass starts.
            /// </summary>
            public async Task Load()
            {
                SPTreeNodeInformation sContext;
                List<Web> webs = new List<Web>();
                List<string> relativeUrls = new List<string>();
                HashSet<string> webIds = new HashSet<string>();
                // The list begins with a blank Web ahead of the fetched ones; the lookup by id
                // further down searches every entry, including this one.
                webs.Add(new Web());
                var primaryJobs = tracker.nodeInfoList.Where(m => m.IsPrimary);
                // Only the first primary node's JobId is used; when no node is primary this is the
                // default value of the JobId type.
                var primaryJobID = primaryJobs.Select(m => m.JobId).FirstOrDefault();
                List<Web> jsonWebResult = new List<Web>();
                //find the primary webs
                for(int i = 0; i < tracker.nodeInfoList.Count(); i++)
                {
                    // Every node sharing the primary job id is fetched, not just the first.
                    // relativeUrls and webIds keep one copy of each value, while webs keeps every
                    // fetched entry, duplicates included.
                    if(tracker.nodeInfoList[i].JobId == primaryJobID)
                    {
                        sContext = tracker.nodeInfoList[i];
                        jsonWebResult = await tracker.GetWebs(sContext);
                        foreach (var web in jsonWebResult)
                        {
                            if(!relativeUrls.Contains(web.ServerRelativeUrl))
                                relativeUrls.Add(web.ServerRelativeUrl);
                            if (!webIds.Contains(web.ID))
                                webIds.Add(web.ID);
                            webs.Add(web);
                        }
                    }
                }
                foreach (var id in webIds)
                {
                    // count and the check below are both taken over webIds. Their value decides
                    // which of the two paths this id takes.
                    int count = webIds.ToList().FindAll(item => item == id).Count();
                    Pelvera.SPInsight.Core.Models.ComparisonDetails jJob = null, rootJob = null;
                    Pelvera.SPInsight.Core.SPTreeNodeInformation sRootJob = null, sJJob = null;
                    // rootJob is the first comparison record of the primary job and may be null
                    // when none exists.
                    var primaryDetails = tracker._compareDetails.Where(w => w.JobId == primaryJobID).ToList();
                    rootJob = primaryDetails.FirstOrDefault();
                    var srootjobs = tracker.nodeInfoList.Where(w => w.IsPrimary).ToList();
                    // Indexing [0] throws when no node in nodeInfoList is marked primary.
                    sRootJob = srootjobs[0];
                    // jids is a fresh copy of webIds, so removing from it leaves the set itself
                    // unchanged.
                    var jids = webIds.ToList();
                    if (webIds.ToList().FindAll(item => item == id).Count() == 1)
                    {
                        // Finds a relative URL equal to the web id. Only when such a URL is found
                        // and removed is the id also dropped from jids.
                        if (relativeUrls.Remove(
                            relativeUrls.Find(item => item == id)))
                        {
                            jids.Remove(
                                jids.Find(item => item == id));
                        }
                        // A count of one sends the web down the added path; any other count takes
                        // the removed path.
                        string s = count == 1 ? "added" : "removed";
                        // sJJob is the first Compare node outside the primary job, and jJob the
                        // first comparison record outside it; either is null when none exists.
                        sJJob = tracker.nodeInfoList.Where(w => w.JobType == SPJobType.Compare && w.JobId != primaryJobID).FirstOrDefault();
                        jJob = tracker._compareDetails.Where(w => w.JobId != primaryJobID && w.JobId != primaryJobID).FirstOrDefault();
                        // fIndex is the position of the primary node's folder under the "Webs"
                        // tree data, or -1 when no folder has that ID.
                        var fIndex = tracker.SPTreeView._nodeData["Webs"].Folders.FindIndex(list => list.ID == sRootJob.ID);
                        if (s == "removed" && rootJob != null)
                        {
                            // The web is dropped from the top-level Webs list only when the folder
                            // holds a single web and that top-level list holds at most one.
                            if(tracker.SPTreeView._nodeData["Webs"].Folders[fIndex].Webs.Count == 1 && tracker.SPTreeView._nodeData["Webs"].Webs.Count <= 1)
                                tracker.SPTreeView._nodeData["Webs"].Webs.RemoveAll(item => item.ID == id);
                            // With more than one web in the folder, only the folder's copy is
                            // removed. If that removal matched anything, the secondary node is
                            // dropped from nodeInfoList too.
                            if (fIndex != -1 && tracker.SPTreeView._nodeData["Webs"].Folders[fIndex].Webs.Count > 1)
                            {
                                if (tracker.SPTreeView._nodeData["Webs"].Folders[fIndex].Webs.RemoveAll(item => item.ID == id) > 0)
                                    tracker.nodeInfoList.Remove(sJJob);

                                // Clears the missing-web results for this id from the secondary
                                // record, matching only entries flagged as both folder and
                                // missing.
                                jJob.ComparisonResults.RemoveAll(item => item.IsFolder == true && item.IsMissing == true && item.ID == id);
                            }
                            else
                            {
                                // Otherwise only the first matching missing-web result is taken
                                // off the primary record. Remove is given null when there is no
                                // match.
                                var comResult1 = rootJob.ComparisonResults.Where(item => item.IsFolder == true && item.IsMissing == true && item.ID == id).FirstOrDefault();
                                rootJob.ComparisonResults.Remove(comResult1);
                            }
                        }
                        else if (s == "added")
                        {
                            Web web = null;
                            web = webs.Where(item => item.ID == id).FirstOrDefault();
                            // No result is built when no collected web carries this id.
                            if (web != null)
                            {
                                // The web becomes a result flagged as a missing folder of type
                                // SPWeb with JobId 0. The same instance is added to every
                                // receiving record, so a later change to it shows in all of them.
                                var comResult = new ComparisonResult();
                                comResult.DependentChildCount = 0;
                                comResult.ID = web.ID;
                                comResult.IsFolder = true;
                                comResult.IsMissing = true;
                                comResult.JobId = 0;
                                comResult.Name = web.Name;
                                comResult.Title = web.Title;
                                comResult.Url = web.ServerRelativeUrl;
                                comResult.Type = "SPWeb";
                                rootJob.ComparisonResults.Add(comResult);
                                // nodeInfoList[i] and _compareDetails[i] are treated as the same
                                // job, so both lists must keep the same order and length.
                                for (int i = 0; i < tracker.nodeInfoList.Count; i++)
                                {
                                    if (tracker.nodeInfoList[i].IsPrimary == false)
                                    {
                                        // A secondary job with no web filter receives the result
                                        // unconditionally, with no check for an existing entry.
                                        if (tracker.nodeInfoList[i].ComparisonOption.WebFilter.Count == 0)
                                        {
                                            tracker._compareDetails[i].ComparisonResults.Add(comResult);
                                        }
                                        else
                                        {
                                            // With a filter, the result is added only when the
                                            // filter lists this web's URL and the record has no
                                            // result with that Url yet. For example, filter
                                            // ["/sites/hr"] and web "/sites/hr" add it once; a
                                            // second pass finds the Url and skips.
                                            if (tracker.nodeInfoList[i].ComparisonOption.WebFilter.Where(item => item == web.ServerRelativeUrl && !tracker._compareDetails[i].ComparisonResults.Any(j => j.Url == item)).Any())
                                            {
                                                tracker._compareDetails[i].ComparisonResults.Add(comResult);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// No await occurs inside, so the method completes synchronously. Records are handled
            /// one after another.
            /// </summary>
            public async Task TrackChanges()
            {
                // ToList iterates a snapshot, so changes to _compareDetails during the loop do not
                // disturb it.
                foreach (var item in tracker._compareDetails.ToList())
                {
                    var job = tracker.nodeInfoList.Find(items => items.JobId == item.JobId);
                    // A record whose job no longer has a node in nodeInfoList is left untouched.
                    if (job == null)
                    {
                        continue;
                    }

                    // Content types are merged only when the record's current results say they are
                    // part of the comparison.
                    SPCompareEditableComponents components = CompareManager.GetComparableResultComponents(item.ComparisonResults);
                    if (components.IncludeContentTypes)
                    {
                        var toAdd = new List<CompareSourceSiteContentType>();
                        // Source content types are merged by name. Names already present are
                        // skipped, and a null source list adds nothing.
                        if (item.SourceSPWebContentTypes != null)
                        {
                            foreach (var content in item.SourceSPWebContentTypes)
                            {
                                if (!item.SourceSiteContentType.Any(i => i.SiteContentTypeName == content.SiteContentTypeName))
                                    toAdd.Add(content);
                            }
                        }
                        item.SourceSiteContentType.AddRange(toAdd);
                        // One target entry is kept per web, keyed as name-URL; for example, Name
                        // "hr" and URL "/sites/hr" give the key "hr-/sites/hr".
                        foreach (var web in job.Webs.Select(w => w.Data))
                        {
                            CompareTargetSiteContentType targetContentType;
                            if (!item.TargetSiteContentType.Any(i => i.Key == $"{web.Name}-{web.ServerRelativeUrl}"))
                            {
                                targetContentType = new CompareTargetSiteContentType();
                                targetContentType.Key = $"{web.Name}-{web.ServerRelativeUrl}";
                                item.TargetSiteContentType.Add(targetContentType);
                            }
                            // Re-reads the entry by key, so both a newly created entry and an
                            // existing one take the same path below.
                            targetContentType = item.TargetSiteContentType.Where(i => i.Key == $"{web.Name}-{web.ServerRelativeUrl}").FirstOrDefault();
                            if (targetContentType != null)
                            {
                                // The job's web is matched by server-relative URL alone; webs with
                                // equal URLs resolve to the first one.
                                var targetWeb = job.Webs.Where(i => i.Data.ServerRelativeUrl == web.ServerRelativeUrl).FirstOrDefault();
                                if(targetWeb != null)
                                {
                                    toAdd = new List<CompareSourceSiteContentType>();
                                    if (targetWeb.Data.SPWebContentTypes != null)
                                    { 
                                        foreach (var content in targetWeb.Data.SPWebContentTypes)
                                        {
                                            if (!targetContentType.Data.Any(i => i.SiteContentTypeName == content.SiteContentTypeName))
                                                toAdd.Add(content);
                                        }
                                    }
                                    // Only content types whose name the entry lacks are appended,
                                    // so repeated calls do not duplicate names.
                                    targetContentType.Data.AddRange(toAdd);
                                }
                            }
                        }
                    }
                    // The reconcile and flag copying below run only for the two allow-edits
                    // options; any other option skips them.
                    if ((item.ComparisonOption.AttributeDifferenceOptions == GlobalConstants.CompareAllowEditsInPlace) ||
                        (item.ComparisonOption.AttributeDifferenceOptions == GlobalConstants.CompareAllowEditsSelection))
                    {
                        // The work runs on a separate task that is waited on at once, so each
                        // record is finished before the next one is examined.
                        var task = Task.Factory.StartNew(() =>
                        {
                            foreach(var comparisonResult in item.ComparisonResults)
                            {
                                // Existing folders need no reconcile or flag change and are
                                // skipped.
                                if (comparisonResult.IsFolder && comparisonResult.IsMissing == false)
                                {
                                    continue;
                                }

                                // Missing folders are also skipped when the record is set to take
                                // no sync action.
                                if (comparisonResult.IsFolder && comparisonResult.IsMissing && item.ComparisonOption.SyncNoAction)
                                {
                                    continue;
                                }

                                // List items are keyed in SourceSPListItems by their own Url.
                                if (comparisonResult.Type == GlobalConstants.SPListItemType)
                                {
                                    CompareListItemRelation ListItemRelation;

                                    if (item.SourceSPListItems.Any(i => i.Key == comparisonResult.Url) == false)
                                    {
                                        ListItemRelation = new CompareListItemRelation();
                                        ListItemRelation.Key = comparisonResult.Url;
                                        item.SourceSPListItems.Add(ListItemRelation);
                                    }
                                    ListItemRelation = item.SourceSPListItems.Where(m => m.Key == comparisonResult.Url).FirstOrDefault();

                                    // The list is found by matching the result's ParentUrl. Its
                                    // list items are then narrowed to the one whose URL matches
                                    // the result; a job without that list has no such item.
                                    var list = job.Lists.Where(i => i.Data.ServerRelativeUrl == comparisonResult.ParentUrl).FirstOrDefault();

                                    //get list items from target and update datamodel
                                    var listitem = job.ListItems.Where(i => list != null && i.Parent == list.ID && i.Data.ServerRelativeUrl == comparisonResult.Url).FirstOrDefault();
                                    if (listitem != null)
                                    {
                                        // Reconciles in both directions by UniqueId, leaving only
                                        // the ids both sides share. For example, source A,B and
                                        // target B,C both end up holding B.
                                        if (listitem.Data.Exists == true)
                                        {
                                            // Both delete lists are built before anything is
                                            // removed, so the second comparison still sees the
                                            // original source entries.
                                            var toDeleteSourceList = ListItemRelation.Data.Where(i => !listitem.Data.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            var toDeleteTargetList = listitem.Data.Data.Where(i => !ListItemRelation.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            foreach (var todelete in toDeleteSourceList)
                                            {
                                                ListItemRelation.Data.Remove(todelete);
                                            }
                                            foreach (var todelete in toDeleteTargetList)
                                            {
                                                listitem.Data.Data.Remove(todelete);
                                            }
                                        }
                                    }
                                }
                                else if (comparisonResult.Type == GlobalConstants.SPFileType)
                                {
                                    // Files are keyed by ParentUrl rather than by their own Url,
                                    // so files sharing a parent share one relation.
                                    CompareListItemRelation ListItemRelation;

                                    if (item.SourceSPListFiles.Any(i => i.Key == comparisonResult.ParentUrl) == false)
                                    {
                                        ListItemRelation = new CompareListItemRelation();
                                        ListItemRelation.Key = comparisonResult.ParentUrl;
                                        item.SourceSPListFiles.Add(ListItemRelation);
                                    }
                                    ListItemRelation = item.SourceSPListFiles.Where(m => m.Key == comparisonResult.ParentUrl).FirstOrDefault();

                                    // The file entry is found among the job's list items by
                                    // ParentUrl, without checking which list it belongs to.
                                    var file = job.ListItems.Where(i => i.Data.ServerRelativeUrl == comparisonResult.ParentUrl).FirstOrDefault();

                                    if (file != null)
                                    {
                                        if (file.Data.Exists == true)
                                        {
                                            // Same two-sided UniqueId reconcile as for list items,
                                            // applied to the file relation.
                                            var toDeleteSourceList = ListItemRelation.Data.Where(i => !file.Data.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            var toDeleteTargetList = file.Data.Data.Where(i => !ListItemRelation.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            foreach (var todelete in toDeleteSourceList)
                                            {
                                                ListItemRelation.Data.Remove(todelete);
                                            }
                                            foreach (var todelete in toDeleteTargetList)
                                            {
                                                file.Data.Data.Remove(todelete);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Any other result type is reconciled against the job's
                                    // ListWebs, keyed by ParentUrl.
                                    SPNodeRelation<string> otherWebsNodeRelation;

                                    if (item.SourceSPListWebs.Any(i => i.Key == comparisonResult.ParentUrl) == false)
                                    {
                                        otherWebsNodeRelation = new SPNodeRelation<string>();
                                        otherWebsNodeRelation.Key = comparisonResult.ParentUrl;
                                        item.SourceSPListWebs.Add(otherWebsNodeRelation);
                                    }
                                    otherWebsNodeRelation = item.SourceSPListWebs.Where(m => m.Key == comparisonResult.ParentUrl).FirstOrDefault();

                                    // The sub-web is matched on its Parent value rather than on a
                                    // URL of its own.
                                    var subWeb = job.ListWebs.Where(i => i.Parent == comparisonResult.ParentUrl).FirstOrDefault();

                                    if (subWeb != null)
                                    {

                                        if (subWeb.Data.Exists == true)
                                        {
                                            // Same two-sided UniqueId reconcile, applied to the
                                            // web relation.
                                            var toDeleteSourceList = otherWebsNodeRelation.Data.Where(i => !subWeb.Data.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            var toDeleteTargetList = subWeb.Data.Data.Where(i => !otherWebsNodeRelation.Data.Any(j => i.UniqueId == j.UniqueId)).ToList();
                                            foreach (var todelete in toDeleteSourceList)
                                            {
                                                otherWebsNodeRelation.Data.Remove(todelete);
                                            }
                                            foreach (var todelete in toDeleteTargetList)
                                            {
                                                subWeb.Data.Data.Remove(todelete);
                                            }
                                        }
                                    }
                                }
                                // Picks the first stored result with this ID; when IDs repeat, it
                                // may be a different object from comparisonResult.
                                var itemToAlter = item.ComparisonResults.Where(s => s.ID == comparisonResult.ID).FirstOrDefault();
                                // For in-place edits, the editable-in-place flag is carried over,
                                // and both the per-result options and the record's negated options
                                // are cleared.
                                if (item.ComparisonOption.AttributeDifferenceOptions == GlobalConstants.CompareAllowEditsInPlace)
                                {
                                    itemToAlter.EditableInPlace = comparisonResult.EditableInPlace;
                                    itemToAlter.EditableOptions.Clear();
                                    item.NegatedOptions.Clear();
                                    continue;
                                }
                                // For selection edits, the editable options are carried over, and
                                // the negated option details are cleared along with the record's
                                // negated options.
                                if (item.ComparisonOption.AttributeDifferenceOptions == GlobalConstants.CompareAllowEditsSelection)
                                {
                                    itemToAlter.EditableOptions = comparisonResult.EditableOptions;
                                    itemToAlter.NegatedOptionsInfo.Clear();
                                    item.NegatedOptions.Clear();
                                    continue;
                                }
                            }
                        });
                        // Blocks the caller until every result in this record has been processed.
                        task.Wait();
                    }
                }
            }

        }
    }
}
