/*
 * Compares farm feature definitions and site lists across several inventory jobs in a tree grid.
 * Each tracker gathers identities from every job into a deduplicated key set, adds one top-level
 * row per key, and writes each job's copy into the column whose index is that job's position in
 * _settings. Child rows compare a job's item with the primary job's copy, found through the first
 * IsPrimary entry in nodeInfoList. A row turns red on any difference or absence, and its Tag holds
 * the per-job ComparisonDetails. SiteListTracker also has a Load step that resolves a SharePoint
 * context and awaits FetchSourceSite with it.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Models;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;

using Pelvera.SPInsight.Core.Models;

using Pelvera.SPInsight.UserControls.Advanced;
using System.Drawing;
using System.Windows.Forms;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {

        internal partial class FarmFeatureTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Fills the grid with one top-level row per farm Id found in any job and one child row
            /// per feature key. Each job's data goes into the column of its InventorySettings
            /// entry. The body has no await, so it runs to completion before returning its task.
            /// </summary>
            public async Task TrackChanges()
            {
                // Clears existing rows so repeated calls rebuild the view instead of adding to it.
                _compareTracker._treeGridView.Nodes.Clear();
                int primaryJobID;
                var primarytree = _compareTracker.nodeInfoList.Where(m => m.IsPrimary);
                // With no IsPrimary entry, FirstOrDefault yields 0, so farms below holds only
                // farms whose JobId is 0.
                var primaryJobInfo = primarytree.Select(m => m.JobId).FirstOrDefault();
                primaryJobID = primaryJobInfo;

                List<Farm> farms = new List<Farm>();
                List<string> ids = new List<string>();
                if (_compareTracker.compareDataModelFarm != null)
                {
                    // Ids are turned into strings so a HashSet can deduplicate them; a farm
                    // captured by three jobs adds its Id three times but yields one row.
                    ids.AddRange(_compareTracker.compareDataModelFarm.Select(item=>item.Id.ToString()).ToList());
                    // farms holds only the primary job's snapshots, and farmindex below looks up
                    // the reference copy here.
                    farms.AddRange(_compareTracker.compareDataModelFarm.Where(w => w.JobId == primaryJobID));
                }
                var allistids = new HashSet<String>(ids);
                ids = null;
                
                // If compareDataModelFarm is null the set is empty and the loop never runs, so its
                // unguarded use of compareDataModelFarm is never reached with null.
                foreach (var id in allistids)
                {
                    TreeGridNode nodefarm = _compareTracker._treeGridView.Nodes.Add("");
                    nodefarm.Image = _compareTracker._imageList.Images["farm"];
                    bool newAddition = true;
                    // Each id came from Guid.ToString, so new Guid(id) parses back the same value.
                    // farmindex is -1 when the primary job has no snapshot of this farm, which
                    // sends the comparison below to its no-reference branch.
                    int farmindex = farms.FindIndex(item => item.Id == new Guid(id));
                    List<Farm> allfarms = new List<Farm>();
                    // allfarms holds this farm's snapshot from each job, in compareDataModelFarm
                    // order, and its first entry decides which pass builds the child rows.
                    allfarms.AddRange(_compareTracker.compareDataModelFarm.Where(w => w.Id == new Guid(id)).ToList());

                    foreach (Farm farm in allfarms)
                    {
                        // k counts positions in _settings, so a snapshot's name lands in its job's
                        // column; with settings for jobs 7, 9 and 12, a snapshot from job 9 writes
                        // cell 1.
                        var k = 0;
                        foreach (InventorySettings sites in _compareTracker._settings)
                        {
                            if (farm.JobId == sites.UniqueId)
                            {
                                string Name = farm.Name;
                                var List_FD_Names = new List<string>();
                                // Keys are gathered only in the pass for a snapshot that has
                                // FeatureDefinitions; a snapshot without them gets an empty key
                                // set and creates no child rows in its pass.
                                if (farm.FeatureDefinitions != null)
                                {
                                    // Top mode matches features across jobs by Id, and any other
                                    // mode matches them by Name; every lookup below repeats the
                                    // same choice, so keys and FindIndex predicates stay
                                    // consistent.
                                    if(_compareTracker._featureCompareMode == ListYPos.Top)
                                    {
                                        // The key set is built from every snapshot of this farm,
                                        // so a feature present in any job gets a row. Snapshots
                                        // without FeatureDefinitions add no keys.
                                        foreach(Farm farmItem in allfarms.Where(w => w.FeatureDefinitions != null))
                                        {
                                            List_FD_Names.AddRange(farmItem.FeatureDefinitions.Select(item => item.Id.ToString()).ToList());
                                        }
                                    }
                                    else
                                    {
                                        foreach (Farm farmItem in allfarms.Where(w => w.FeatureDefinitions != null))
                                        {
                                            List_FD_Names.AddRange(farmItem.FeatureDefinitions.Select(item => item.Name.ToString()).ToList());
                                        }
                                    }
                                    
                                }
                                
                                // The HashSet merges keys shared by several snapshots, so each
                                // feature gets a single child row, ordered by the set's
                                // enumeration.
                                var List_FD_All = new HashSet<string>(List_FD_Names);
                                List_FD_Names = null;
                                
                                foreach (var item_FD_All_Names in List_FD_All)
                                {
                                    // Child rows are built once per farm, in the pass for
                                    // allfarms[0]. That pass itself walks every snapshot in
                                    // allfarms, so later passes only set the farm row's own cell.
                                    if (farm == allfarms[0])
                                    {
                                        var nodeSite = nodefarm.Nodes.Add("");
                                        var comparisonlist = new List<Core.Models.ComparisonDetails>();

                                        // For each key, every job's snapshot fills its own column
                                        // of the same child row, and each snapshot that has the
                                        // feature adds one ComparisonDetails to the shared
                                        // comparisonlist.
                                        foreach (Farm FD in allfarms)
                                        {
                                            // m plays the same role as k: the column index of FD's
                                            // job, counted over _settings.
                                            int m = 0;
                                            foreach (InventorySettings FL_Sites in _compareTracker._settings)
                                            {
                                                // A snapshot with null FeatureDefinitions leaves its
                                                // column of this row untouched and adds nothing to
                                                // the Tag.
                                                if (FD.JobId == FL_Sites.UniqueId && FD.FeatureDefinitions != null)
                                                {
                                                    int index = 0;
                                                    if(_compareTracker._featureCompareMode == ListYPos.Top)
                                                    {
                                                        index = FD.FeatureDefinitions.FindIndex(item => item.Id.ToString() == item_FD_All_Names);
                                                    }                                                   
                                                    else
                                                    {
                                                        index = FD.FeatureDefinitions.FindIndex(item => item.Name == item_FD_All_Names);
                                                    }
                                                    var isMatch = true;
                                                    var match = new ComparisonDetails();
                                                    match.JobId = FD.JobId;
                                                    match.Type = SPTreeNodeType.Feature;

                                                    // index is -1 when this job's snapshot lacks the
                                                    // feature, which leads to the else branch with a
                                                    // blank cell.
                                                    if (!index.Equals(-1))
                                                    {
                                                        FeatureDefinition matchingNode = FD.FeatureDefinitions[index];
                                                        FeatureDefinitionViewModel featuredefinitionCelldata = new FeatureDefinitionViewModel(matchingNode);
                                                        match.UniqueId = matchingNode.uniqueId;
                                                        string displayName = matchingNode.Name;
                                                        // When a primary snapshot exists, this job's feature
                                                        // is compared with the primary's copy of the same
                                                        // key; without one, no difference list is computed.
                                                        if (!farmindex.Equals(-1))
                                                        {
                                                            int a = 0;

                                                            if(_compareTracker._featureCompareMode == ListYPos.Top)
                                                            {
                                                                // The null-conditional with ?? -1 treats a primary
                                                                // snapshot that has no FeatureDefinitions like one
                                                                // that lacks this feature.
                                                                a = farms[farmindex].FeatureDefinitions?.FindIndex(item => item.Id.ToString() == item_FD_All_Names) ?? -1;
                                                            }
                                                            else
                                                            {
                                                                a = farms[farmindex].FeatureDefinitions?.FindIndex(item => item.Name == item_FD_All_Names) ?? -1;
                                                            }
                                                            if (!a.Equals(-1))
                                                            {
                                                                FeatureDefinitionViewModel primaryFeature = new FeatureDefinitionViewModel(farms[farmindex].FeatureDefinitions[a]);
                                                                // GetDifference runs on the primary's view model
                                                                // with this job's view model as argument, and any
                                                                // non-empty result marks the row as differing.
                                                                match.differences = primaryFeature.GetDifference(featuredefinitionCelldata);
                                                                if (match.differences.Count > 0)
                                                                {
                                                                    isMatch = false;
                                                                }
                                                            }
                                                            else
                                                            {
                                                                // The primary job lacks this feature, so the row is
                                                                // flagged and the match carries an empty difference
                                                                // list.
                                                                isMatch = false;
                                                                nodeSite.Cells[m].Value = "";
                                                                match.differences = new List<string>();
                                                            }
                                                            // The feature icon is set only when this job's copy
                                                            // has a non-empty name.
                                                            if (displayName != "")
                                                            {
                                                                nodeSite.Image = _compareTracker._imageList.Images["Feature.png"];
                                                            }
                                                            var featureCell = nodeSite.Cells[m];
                                                            featureCell.Value = displayName;
                                                            comparisonlist.Add(match);
                                                        }
                                                        else
                                                        {
                                                            // No primary snapshot of this farm exists, so every
                                                            // job's copy is flagged as differing while its name
                                                            // still shows in its column.
                                                            isMatch = false;
                                                            nodeSite.Cells[m].Value = matchingNode.Name;
                                                            match.differences = new List<string>();
                                                            comparisonlist.Add(match);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // This job lacks the feature, so its column is
                                                        // blanked. Unlike the found branches, this branch
                                                        // adds no ComparisonDetails, so the Tag lists only
                                                        // jobs that have the feature.
                                                        isMatch = false;
                                                        nodeSite.Cells[m].Value = "";
                                                        match.differences = new List<string>();
                                                    }
                                                    if (!isMatch)
                                                    {
                                                        // A single job that differs or lacks the feature
                                                        // turns the whole row red; nothing in this method
                                                        // sets the colour back.
                                                        nodeSite.DefaultCellStyle.ForeColor = Color.Red;
                                                    }
                                                    // comparisonlist is one object per row, so the Tag
                                                    // finishes with every match added for this row
                                                    // across all jobs.
                                                    nodeSite.Tag = comparisonlist;
                                                }
                                                m++;
                                            }
                                        }
                                    }
                                }
                                // The farm row's column k shows this snapshot's name, so each
                                // job's column names the farm as that job recorded it.
                                var nodeStatus = nodefarm.Cells[k];
                                nodeStatus.Value = Name;
                               
                            }
                            k++;
                        }
                    }

                    if (!newAddition)
                    {
                        nodefarm.DefaultCellStyle.ForeColor = Color.Red;
                    }
                }
            }
        }

        internal partial class SiteListTracker : ITracker, IDisposable
        {
          
            /// <summary>
            /// Parent tracker whose grid, image list, settings and comparison data this tracker
            /// reads and writes.
            /// </summary>
            private CompareTracker _compareTracker;

            public SiteListTracker(CompareTracker trackerBase)
            {
                _compareTracker = trackerBase;
            }

            public void Dispose()
            {
            }

            public async Task Load()
            {
                        // Resolves the SharePoint context for SharePointProxy.Instance.Url; it is
                        // passed to GetWebTitle and to FetchSourceSite.
                        var sharePointContext = SharePointOperations.Instance.GetCurrentSiteContext(SharePointProxy.Instance.Url);
                        List<Web> compareFeaturesSites = new List<Web>();
                        List<string> ids = new List<string>();
                        var alllistids = new HashSet<String>(ids);
                        ids = null;
                        foreach (Web web in compareFeaturesSites)
                        {
                            web.Title = (await GetWebTitle(web.ServerRelativeUrl, sharePointContext)).Title;
                        }
                        var sourceSite = await FetchSourceSite(sharePointContext);
                  
            }

            /// <summary>
            /// Adds one top-level row per distinct web key. Under each row it adds rows keyed by
            /// titles taken from the primary job's webs, and it compares each job's list of that
            /// title with the primary job's list. It awaits Task.Delay(1) inside the loops, so it
            /// yields repeatedly while it runs.
            /// </summary>
            public async Task TrackChanges()
            {
                
                        int primaryJobID;
                        var primarytree = _compareTracker.nodeInfoList.Where(m => m.IsPrimary);
                        // As in the farm tracker, with no IsPrimary entry the primary job id falls
                        // back to 0.
                        var primaryJobInfo = primarytree.Select(m => m.JobId).FirstOrDefault();
                        primaryJobID = primaryJobInfo;

                        List<Web> webs = new List<Web>();
                        List<string> ids = new List<string>();
                        if (_compareTracker.compareDataModelWebs != null)
                        {
                            // IDs and server-relative URLs share one key set, and parenttreeList
                            // below matches a key against either field, so a web whose ID differs
                            // from its URL yields a row for each.
                            ids.AddRange(_compareTracker.compareDataModelWebs.Select(item => item.ID).ToList());
                            ids.AddRange(_compareTracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                            // webs holds the primary job's copies; both the child-row titles and
                            // the reference lists for comparison come from here.
                            webs.AddRange(_compareTracker.compareDataModelWebs.Where(w => w.JobId == primaryJobID));
                        }
                        // Duplicates across jobs collapse, so the same URL captured by two jobs
                        // gives one row.
                        var allistids = new HashSet<String>(ids);
                        ids = null;

                        foreach (var id in allistids)
                        {
                            var node = _compareTracker._treeGridView.Nodes.Add("");
                            node.Image = _compareTracker._imageList.Images["Site"];

                            bool newNodeToBeTobeMarkedAsRed = true;

                            // index finds the primary web by URL only. For a row keyed by an ID it
                            // is -1 unless some primary web's URL equals that ID, and then the
                            // list comparison branch is skipped.
                            var index = webs.FindIndex(item => item.ServerRelativeUrl == id);
                            var index2 = webs.FindIndex(item => item.ID == id);

                            List<Web> parenttreeList = new List<Web>();
                            // parenttreeList gathers every job's web whose URL or ID equals the
                            // key, and its first entry supplies the title in the row label.
                            parenttreeList.AddRange(_compareTracker.compareDataModelWebs.Where(w => w.ServerRelativeUrl == id || w.ID == id).ToList());


                            foreach (Web web in parenttreeList)
                            {
                                // Yields once per web before its columns are filled.
                                await Task.Delay(1);
                                var k = 0;
                                // k indexes columns by position in _settings, as in the farm
                                // tracker.
                                foreach (InventorySettings settings in _compareTracker._settings)
                                {
                                    // Child rows are built only from the column of the web's own
                                    // job, and only for webs whose
                                    // AdditionalInformation.Parent.ParentSite is null.
                                    if (web.JobId == settings.UniqueId && web.AdditionalInformation.Parent.ParentSite == null)
                                    {
                                        string url = web.ServerRelativeUrl.ToString();
                                        // The root web's URL is "/", so its title is appended to
                                        // tell roots apart; "/" with title "Home" becomes "/Home".
                                        if (web.ServerRelativeUrl == "/")
                                        {
                                            url = url + web.Title;

                                        }
                                        // Row keys come from the primary webs. Each is written as
                                        // lower-cased URL, a hyphen and the title, kept if it
                                        // contains the lower-cased url, and split back to the part
                                        // after the first hyphen. For url "/sites/hr", a primary
                                        // web "/sites/hr/team" titled "Team" gives
                                        // "/sites/hr/team-Team", which passes and yields "Team".
                                        // The substring test also lets "/sites/hrapps" pass.
                                        List<string> combinedNames = webs.Select(item => item.ServerRelativeUrl.ToLower() + "-" + item.Title).ToList();
                                        combinedNames = combinedNames.Where(item => item.Contains(url.ToLower())).ToList();
                                        combinedNames = combinedNames.Select(item => item.Split('-')[1]).ToList();

                                        // Equal titles collapse, so each distinct title gets one
                                        // child row.
                                        var allValuesList = new HashSet<string>(combinedNames);
                                        foreach (var list in allValuesList)
                                        {
                                            var nodeSite = node.Nodes.Add("");
                                            SiteViewModel PrimarySiteObj = null;
                                            List<ListViewModel> primarylisttree = new List<ListViewModel>();
                                            var comparisonlist = new List<Core.Models.ComparisonDetails>();
                                            // This loop walks every job's copy in parenttreeList
                                            // and writes into column m of the same child row.
                                            foreach (Web primarysite in parenttreeList)
                                            {
                                                int m = 0;
                                                await Task.Delay(1);
                                                foreach (InventorySettings sites in _compareTracker._settings)
                                                {
                                                    if (primarysite.JobId == sites.UniqueId)
                                                    {
                                                        var siteurlWithWebtitle = primarysite.ServerRelativeUrl.ToString();

                                                        if (siteurlWithWebtitle == "/")
                                                        {
                                                            siteurlWithWebtitle = siteurlWithWebtitle + primarysite.Title;

                                                        }
                                                        // This is a substring test on each job's copy of
                                                        // this web, so each copy writes into its job's
                                                        // column of this row.
                                                        if (siteurlWithWebtitle.Contains(url))
                                                        {
                                                            // The row key is looked up as a list title in this
                                                            // job's web; -1 leaves the column blank and adds no
                                                            // ComparisonDetails.
                                                            var siteIndex = primarysite.Lists.FindIndex(item => item.Title == list);
                                                            var isMatch = true;
                                                            var matchChangelist = new ComparisonDetails();
                                                            matchChangelist.JobId = primarysite.JobId;
                                                            matchChangelist.Type = SPTreeNodeType.List;

                                                            if (!siteIndex.Equals(-1))
                                                            {

                                                                var matchingSite = primarysite.Lists[siteIndex];
                                                                matchChangelist.UniqueId = matchingSite.uniqueId;
                                                                string ParentidOfList = matchingSite.ParentWebID;
                                                                string displayName = "";

                                                                // The cell shows the last '/' segment of
                                                                // InternalName, but only when the list's ParentWebID
                                                                // equals this web's ID; otherwise it is empty.
                                                                // InternalName "/sites/hr/Lists/Tasks" shows
                                                                // "Tasks".
                                                                if (ParentidOfList == primarysite.ID)
                                                                {
                                                                    string[] listname = matchingSite.InternalName.Split('/');
                                                                    displayName = listname[listname.Length - 1];
                                                                }

                                                                var siteListCell = nodeSite.Cells[m];

                                                                siteListCell.Value = displayName;

                                                                var listviewsites = new ListViewModel(matchingSite);
                                                                primarylisttree.Add(listviewsites);



                                                                if (web.JobId == primarysite.JobId)
                                                                {
                                                                    PrimarySiteObj = primarysite.clone();
                                                                    PrimarySiteObj.Lists = primarylisttree;
                                                                }


                                                                // When index is -1 neither branch runs, so isMatch
                                                                // stays true and differences keeps its initial
                                                                // ComparisonDetails value.
                                                                if (!index.Equals(-1))
                                                                {
                                                                    int a = 0;
                                                                    // The same title is looked up in the primary web's
                                                                    // lists; a miss flags the row and blanks this job's
                                                                    // cell.
                                                                    a = webs[index].Lists.FindIndex(item => item.Title == list);
                                                                    if (!a.Equals(-1))
                                                                    {
                                                                        ListViewModel primaryList = new ListViewModel(webs[index].Lists[a]);

                                                                        // The primary list's view model is compared with
                                                                        // this job's list, and a non-empty result marks the
                                                                        // row red.
                                                                        matchChangelist.differences = primaryList.GetDifference(matchingSite);
                                                                        if (matchChangelist.differences.Count > 0)
                                                                        {
                                                                            isMatch = false;
                                                                        }
                                                                    }
                                                                    else
                                                                    {
                                                                        isMatch = false;
                                                                        nodeSite.Cells[m].Value = "";
                                                                        matchChangelist.differences = new List<string>();
                                                                    }
                                                                }
                                                                // Only found lists are recorded, so the Tag holds
                                                                // one entry per job that has a list with this title.
                                                                comparisonlist.Add(matchChangelist);
                                                            }
                                                            else
                                                            {
                                                                // This job's web has no list with the row's title.
                                                                isMatch = false;
                                                                nodeSite.Cells[m].Value = "";
                                                                matchChangelist.differences = new List<string>();
                                                            }
                                                            if (!isMatch)
                                                            {
                                                                nodeSite.DefaultCellStyle.ForeColor = Color.Red;
                                                            }
                                                            // The Tag is replaced by the same list object each
                                                            // pass; it ends up holding a match for every job
                                                            // that had the list.
                                                            nodeSite.Tag = comparisonlist;

                                                        }

                                                    }
                                                    m++;
                                                }
                                            }
                                        }
                                    }
                                    // These steps sit outside the job check and run for every
                                    // settings column. Each cell of the top row gets this web's
                                    // URL, and the last web in parenttreeList sets the final text.
                                    var nodestatus = node.Cells[k];

                                    var siteserverurl = web.ServerRelativeUrl.ToString();

                                    if (siteserverurl == "/")
                                    {
                                        siteserverurl = siteserverurl + web.Title;

                                    }
                                    // URL "/sites/hr" with a first title of "HR" shows "/sites/hr
                                    // (HR)".
                                    nodestatus.Value = siteserverurl + "   (" + parenttreeList[0].Title + ")";
                                    k++;
                                }
                            }

                            if (!newNodeToBeTobeMarkedAsRed)
                            {
                                node.DefaultCellStyle.ForeColor = Color.Red;
                            }
                        }
        
            }
        }
    }
}
