/*
 * Builds a permission-level comparison between source and target SharePoint webs and stores the
 * outcome on the shared compare model. Load fills the model's source data with one tree node per
 * web of the selected source site collection, attaching each web's permission levels, and does so
 * only while no web node is present. TrackChanges reads the primary source node's job, pairs
 * cached webs with comparison webs fetched from the service by server-relative URL, and sets a
 * CompareType of Same, Modified, Deleted or Added on source and target levels matched by name or
 * by Id text. It then raises property changes on the affected tree nodes and copies the service's
 * per-web result onto each source web. TrackChanges needs a source node with IsPrimary set, since
 * it reads that node's JobId directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Pelvera.Windows.Application;
using Pelvera.SPInsight.Core;
using System.Security.Cryptography;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region "Internal Class – Start"
        internal partial class PermissionLevelTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Adds source nodes only when SourceData has no Web-type node, so a repeat call after
            /// a successful load adds nothing.
            /// </summary>
            public async Task Load()
            {
                // Prepare Source
                if (MainModel.MainInstance.CompareModel.SourceData.Exists(m => m.Type == Pelvera.SPInsight.Core.Models.DataModels.TreeNode.SPTreeNodetype.Web) == false)
                {
                    SelectedSourceInformation selectedSourceInformation = SPUtility.GetSelectedSourceInformation();
                    // A JobId of zero or below means nothing was selected, and the method returns
                    // without touching the model.
                    if (selectedSourceInformation.JobId > 0)
                    {
                        SPTreeNodeInformation nodeInfo = GetSourceTreeNodeInformation();
                        nodeInfo.JobId = selectedSourceInformation.JobId;
                        nodeInfo.ServerRelativeUrl = selectedSourceInformation.SiteCollection;
                        // The client context is built from GetSourceTreeNodeInfo(), not from
                        // nodeInfo, whose job and URL are set just above.
                        SharePointContext sharePointContext = new SharePointContext(gf.ServiceProvider.GetInstance<IClientRuntimeContextProvider>().CreateClientContext(GetSourceTreeNodeInfo()));
                        // The context must be loaded before LoadWebs is awaited, and the Webs list
                        // is read only after both calls finish.
                        await sharePointContext.LoadSharePointContext();

                        await sharePointContext.LoadWebs();
                        List<Web> webCollection = sharePointContext.Webs;

                        foreach (Web w in webCollection)
                        {
                            // Role assignments are loaded before the permission levels are read
                            // from the same web.
                            await w.LoadRoleAssignmentsDataWithoutSiteCollectionAsync();

                            List<WebPermissionLevel> sourcePermissionLevelCollection =
                               await w.GetWebPermissionLevelsAsync();

                            // Each web gets its own node from Clone of the source node
                            // information, then its job, primary web data and title are set on it.
                            SPTreeNodeInformation treeNodeInformation = GetSourceTreeNodeInformation();
                            treeNodeInformation = treeNodeInformation.Clone();
                            treeNodeInformation.JobId = selectedSourceInformation.JobId;
                            treeNodeInformation.CusrrentWeb = w.CloneOnlyPrimaryData();
                            treeNodeInformation.Text = w.Title;

                            // The callback puts this web's permission levels into the new compare
                            // source web's SourcePermissionLevels, which TrackChanges later
                            // searches by name.
                            CompareSourceWeb compareSourceWeb = await CompareTracker.ag.CloneComapreSourceWeb(sharePointContext,treeNodeInformation, sourceWeb => sourceWeb.SourcePermissionLevels.AddRange(sourcePermissionLevelCollection));
                            treeNodeInformation.SourceMapping = new CompareSourceMapping();
                            treeNodeInformation.SourceMapping.CompareSourceWeb = compareSourceWeb;
                            // JobId is replaced with -9999 after the node is set up, and
                            // TrackChanges tests the primary node's JobId against -9999 when it
                            // picks which nodes to refresh.
                            treeNodeInformation.JobId = -9999;
                            MainModel.MainInstance.CompareModel.SourceData.Add(treeNodeInformation);
                        }
                    }
                }
            }

            /// <summary>
            /// Runs two passes over the cached webs of the primary job. The first walks each web's
            /// source levels and marks the stored source entry and its linked target entry. The
            /// second adds target-only levels as Added. Results are written in place onto the
            /// cached Web objects and their compare webs.
            /// </summary>
            public async Task TrackChanges()
            {
                // FirstOrDefault returns null when no node is primary, and the JobId read on the
                // next line then throws.
                SPTreeNodeInformation primary = MainModel.MainInstance.CompareModel.SourceData.Where(m => m.IsPrimary).FirstOrDefault();
                int primaryJobID = primary.JobId;

                //Web Scans
                List<Pelvera.SPInsight.Core.Models.DataModels.Web> webColletion = DataCacheService.GetWebs().Where(w => w.JobId == primaryJobID).ToList();

                // Job ids are sent to the service as strings. Sources holds every source node's
                // job and targets holds every target node's job.
                List<string> Sources = MainModel.MainInstance.CompareModel.SourceData.Select(m => m.JobId).Select(i => i.ToString()).ToList();
                List<string> targets = MainModel.MainInstance.CompareModel.TargetData.Select(m => m.JobId).Select(i => i.ToString()).ToList();

                // One service call returns the webs of both sides, which are then split by JobId.
                var allComparisonWebs = await Pelvera.SPInsight.Core.Admin.SPInsightClient.ServiceClient.GetAllComparisonWebsAsync(Sources, targets);

                //Source
                List<Pelvera.SPInsight.Core.Models.DataModels.Web> sourceWebCollection = allComparisonWebs.Where(m => MainModel.MainInstance.CompareModel.SourceData.Select(s => s.JobId).ToList().Contains(m.JobId)).ToList();

                // Starts with every cached web URL and removes each URL that a source comparison
                // web also has. For example, cached /a and /b against source /a leaves only /b.
                HashSet<string> deletedWebsUrlInSource = new HashSet<string>(webColletion.Select(w => w.ServerRelativeUrl));

                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web sourceWeb in sourceWebCollection)
                {
                    Pelvera.SPInsight.Core.Models.DataModels.Web wb = webColletion.Find(w => w.ServerRelativeUrl == sourceWeb.ServerRelativeUrl);

                    if (wb != null)
                    {
                        deletedWebsUrlInSource.Remove(wb.ServerRelativeUrl);
                    }
                }


                //Target
                List<Pelvera.SPInsight.Core.Models.DataModels.Web> targetWebCollection = allComparisonWebs.Where(m => new List<int> { 9999 }.Contains(m.JobId)).ToList();
                List<string> addedWebsIdCollectionInTarget = new List<string>();

                // Target comparison webs are those with JobId 9999, matched to cached webs by
                // server-relative URL.
                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web w in targetWebCollection)
                {
                    Pelvera.SPInsight.Core.Models.DataModels.Web wb = webColletion.Find(m => m.ServerRelativeUrl == w.ServerRelativeUrl);

                    if (wb != null)
                    {
                        // A matched cached web keeps a reference to its target web, and both
                        // passes below rely on that reference.
                        wb.CompareTargetWeb = w;
                    }
                    else
                    {
                        // Target webs with no cached counterpart have their IDs collected here.
                        addedWebsIdCollectionInTarget.Add(w.ID);
                    }
                }

                // URLs still in the set with no target web are dropped from it. Those with a
                // target web add that target's ID, so the first pass can mark levels that point
                // into those webs as Deleted.
                HashSet<string> deletedWebsIdCollectionInTarget = new HashSet<string>();
                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web sourceWeb in webColletion)
                {
                    if (deletedWebsUrlInSource.Contains(sourceWeb.ServerRelativeUrl))
                    {
                        if (sourceWeb.CompareTargetWeb == null)
                        {
                            deletedWebsUrlInSource.Remove(sourceWeb.ServerRelativeUrl);
                        }
                        else
                        {
                            deletedWebsIdCollectionInTarget.Add(sourceWeb.CompareTargetWeb.ID);
                        }
                    }
                }

                // First pass. It reads each cached web's source levels and looks for a stored
                // entry whose Name equals the level's Name, or whose Id as text equals that Name.
                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web w in webColletion)
                {
                    List<WebPermissionLevel> permissionLevelCollectionInSource = await w.GetWebPermissionLevelsAsync();

                    foreach (WebPermissionLevel permissionLevelInSource in permissionLevelCollectionInSource)
                    {
                        CompareSourcePermissionLevel compareSourcePermissionLevel;
                        Predicate<WebPermissionLevel> pred = item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name;
                        // List.Find returns the first match or null, and the result is cast to the
                        // source entry type.
                        compareSourcePermissionLevel = (CompareSourcePermissionLevel)(w.CompareSourceWeb.SourcePermissionLevels.Find((Predicate<WebPermissionLevel>)pred));

                        if (compareSourcePermissionLevel != null)
                        {
                            // GUIDs are compared as strings with braces trimmed, so "{x}" and "x"
                            // count as equal.
                            if (compareSourcePermissionLevel.GUID.ToString().TrimStart('{').TrimEnd('}') == permissionLevelInSource.GUID.ToString().TrimStart('{').TrimEnd('}'))
                            {
                                // If the linked target level belongs to a web in the
                                // deleted-target set, the target is marked Deleted and the source
                                // Same. Otherwise both are marked Same. This reads
                                // CompareTargetPermissionLevel with no null check, so a matched
                                // source entry must already have a linked target.
                                if (deletedWebsIdCollectionInTarget.Contains(w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareTargetPermissionLevel.WebId) == true)
                                {
                                    w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name)
                                                                               .FirstOrDefault().CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;

                                    IEnumerable<CompareSourcePermissionLevel> permissions;
                                    permissions = w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name);
                                    if (permissions != null)
                                    {
                                        int len = permissions.ToList().Count;
                                        if (len > 0)
                                        {
                                            permissions.FirstOrDefault().CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;
                                        }
                                    }
                                    w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Same;
                                }
                                else
                                {
                                    w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Same;
                                    w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Same;
                                }
                            }
                            else
                            {
                                // Differing GUIDs mark both the source entry and its linked target
                                // Modified.
                                w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Modified;
                                w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Modified;
                            }

                            // Once a stored source entry matched, the target-side lookup below is
                            // skipped.
                            continue;
                        }

                        CompareTargetPermissionLevel compareTargetPermissionLevel = null;

                        // With no stored source entry, the target web's levels are searched by the
                        // same name-or-Id rule.
                        if (w.CompareTargetWeb != null)
                        {
                            compareTargetPermissionLevel = w.CompareTargetWeb.TargetPermissionLevels
                                .Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault();

                            if (compareTargetPermissionLevel != null)
                            {
                                // Same trimmed-GUID test as above, but here only the target
                                // entry's CompareType is set: Same when the GUIDs agree, Modified
                                // when they differ.
                                if (permissionLevelInSource.GUID.ToString().TrimStart('{').TrimEnd('}') == compareTargetPermissionLevel.GUID.ToString().TrimStart('{').TrimEnd('}'))
                                {
                                    w.CompareTargetWeb.TargetPermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Same;
                                }
                                else
                                {
                                    w.CompareTargetWeb.TargetPermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Modified;
                                }

                                // A matched target level ends the work for this source level.
                                continue;
                            }


                            IEnumerable<CompareSourcePermissionLevel> permLevels = w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name);
                            if (permLevels != null)
                            {
                                int len = permLevels.ToList().Count;


                                if (len > 0)
                                {
                                    CompareTargetPermissionLevel targetFromSource = permLevels.FirstOrDefault().CompareTargetPermissionLevel;
                                    if (targetFromSource != null)
                                    {
                                        targetFromSource.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;
                                    }
                                }
                            }

                            // The null checks let an empty match fall through without throwing.
                            CompareSourcePermissionLevel deletedSourceLevel = permLevels.FirstOrDefault();
                            if (deletedSourceLevel != null)
                            {
                                deletedSourceLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;
                            }
                        }
                        else
                        {
                            // A web with no paired target web marks any matching source entry
                            // Deleted.
                            CompareSourcePermissionLevel unlinkedSourceLevel = w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name).FirstOrDefault();
                            if (unlinkedSourceLevel != null)
                            {
                                unlinkedSourceLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;
                            }

                            IEnumerable<CompareSourcePermissionLevel> permis;
                            permis = w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInSource.Name || item.Id.ToString() == permissionLevelInSource.Name);
                            if (permis != null)
                            {
                                int len = permis.ToList().Count;
                                if (len > 0)
                                {
                                    // The linked target entry is set to Deleted as well when a
                                    // match exists. Its CompareTargetPermissionLevel is read
                                    // without a null check.
                                    permis.FirstOrDefault().CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Deleted;
                                }
                            }


                        }
                    }
                }

                // Second pass. Webs without a paired target web are skipped, because they have no
                // target levels to add.
                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web w in webColletion)
                {
                    if (w.CompareTargetWeb == null)
                    {
                        continue;
                    }

                    List<WebPermissionLevel> permissionLevelCollectionInTarget = await w.CompareTargetWeb.GetWebPermissionLevelsAsync();

                    foreach (WebPermissionLevel permissionLevelInTarget in permissionLevelCollectionInTarget)
                    {
                        CompareTargetPermissionLevel compareTargetPermissionLevel = w.CompareTargetWeb.TargetPermissionLevels
                            .Where(item => item.Name == permissionLevelInTarget.Name || item.Id.ToString() == permissionLevelInTarget.Name).FirstOrDefault();

                        // A target level already in TargetPermissionLevels was handled in the
                        // first pass and is left as is.
                        if (compareTargetPermissionLevel != null)
                        {
                            continue;
                        }
                        else
                        {
                            // The target level is cloned into the target list, then found again by
                            // the same rule so it can be marked Added.
                            w.CompareTargetWeb.TargetPermissionLevels.Add(permissionLevelInTarget.Clone<CompareTargetPermissionLevel>());
                            w.CompareTargetWeb.TargetPermissionLevels.Where(item => item.Name == permissionLevelInTarget.Name || item.Id.ToString() == permissionLevelInTarget.Name).FirstOrDefault().CompareType = Pelvera.SPInsight.Core.CompareType.Added;

                            CompareSourcePermissionLevel tempCompareSourcePermissionLevel =
                                w.CompareSourceWeb.SourcePermissionLevels.Where(item => item.Name == permissionLevelInTarget.Name || item.Id.ToString() == permissionLevelInTarget.Name)
                                                                         .FirstOrDefault();

                            if (tempCompareSourcePermissionLevel != null)
                            {
                                // A source entry with this name that has no linked target is
                                // linked to the new target entry, and that entry is marked Added.
                                if (tempCompareSourcePermissionLevel.CompareTargetPermissionLevel == null)
                                {
                                    tempCompareSourcePermissionLevel.CompareTargetPermissionLevel = w.CompareTargetWeb.TargetPermissionLevels.Where(item => item.Name == permissionLevelInTarget.Name || item.Id.ToString() == permissionLevelInTarget.Name).FirstOrDefault();

                                    tempCompareSourcePermissionLevel.CompareTargetPermissionLevel.CompareType = Pelvera.SPInsight.Core.CompareType.Added;
                                }
                            }
                            else
                            {
                                // When the source side has no entry with this name, a clone of the
                                // target entry is added to SourcePermissionLevels so both lists
                                // show the level.
                                w.CompareSourceWeb.SourcePermissionLevels.Add(w.CompareTargetWeb.TargetPermissionLevels.Where(item => item.Name == permissionLevelInTarget.Name || item.Id.ToString() == permissionLevelInTarget.Name).FirstOrDefault().Clone<CompareSourcePermissionLevel>());
                            }
                        }
                    }
                }


                //Comparison Result

                List<Pelvera.SPInsight.Core.Models.ComparisonDetails> comparisonResultCollection = await Pelvera.SPInsight.Core.Admin.SPInsightClient.ServiceClient.GetComparisonResultAsync(Sources, targets);

                // Picks which nodes to refresh. For example, a primary JobId of 42 gives {42,
                // 9999}, while -9999 gives every target node's JobId.
                List<int> scanIds = primary.JobId != -9999 ? new List<int> { primary.JobId, 9999 } : MainModel.MainInstance.CompareModel.TargetData.Select(m => m.JobId).ToList();
                // Nodes from both SourceData and TargetData whose JobId is in scanIds get
                // OnPropertyChanges, so bound views can read the new CompareType values.
                foreach (SPTreeNodeInformation node in MainModel.MainInstance.CompareModel.SourceData.Union(MainModel.MainInstance.CompareModel.TargetData).Where(m => scanIds.Contains(m.JobId)))
                {
                    node.OnPropertyChanges();
                }
                // Only comparison results for the primary job or job 9999 are kept.
                List<Pelvera.SPInsight.Core.Models.ComparisonDetails> tempList = comparisonResultCollection.Where(m => new List<int> { primary.JobId, 9999 }.Contains(m.JobId)).ToList();
                foreach (Pelvera.SPInsight.Core.Models.DataModels.Web w in webColletion.Where(w => w.CompareSourceWeb != null))
                {
                    // A result applies to a web when its SPObjectId as text equals the compare
                    // source web's ID. The first such result's CompareType is copied, and webs
                    // with no result keep their current value.
                    IEnumerable<ComparisonDetails> list = tempList.Where(m => m.SPObjectId.ToString() == w.CompareSourceWeb.ID);
                    if (list != null)
                    {
                        int x = list.ToList().Count;
                        if (x > 0)
                        {
                            ComparisonDetails c = list.FirstOrDefault();
                        if (c != null)
                        {
                            w.CompareSourceWeb.CompareType = list.FirstOrDefault().CompareType;
                        }
                    }
                  }
                }
            }

        }
        #endregion
    }
}
