/*
 * Rebuilds the source and target list-item metadata comparison tables from the fetched compare
 * data. It clears both tables, groups the compared lists by a key, and for each item writes a
 * source row from the primary job and a target row from each other job that holds the same item.
 * Lists are keyed by title and parent web URL (or title alone at scope 3) when agents differ, and
 * by list ID otherwise; items are keyed by ItemName or by Id in the same way. All inputs come from
 * m_referenceFetcher, and the node type is registered in dictionarynodes at the end.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Web.UI.WebControls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.Windows.Application.Logging;
using System.Data.SqlTypes;

using Pelvera.SPInsight.Core.Compare.ViewModels;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListContentWithMetadataTracker : ITracker, IDisposable
        {
            #region ITracker Members

            /// <summary>
            /// Because the method is async void, it returns to its caller at the first awaited
            /// save, and the caller cannot await it or observe its completion. The dictionarynodes
            /// registration in the finally block can therefore run after Track has already
            /// returned.
            /// </summary>
            public async void Track()
            {
                // The context lives for the whole run, so the removals, every per-row save and the
                // final SaveChanges all go through this one unit of work.
                using (var context = new SharePointContext(m_referenceFetcher.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // These removals are only staged here. They reach the database with the
                        // first SaveChangesAsync, or with the SaveChanges in the finally block if
                        // no row is ever added, for example when compareDataModelList is null.
                        context.SourceListContentMetadatas.RemoveRange(context.SourceListContentMetadatas);
                        context.TargetListContentMetadatas.RemoveRange(context.TargetListContentMetadatas);

                        // Takes the JobId of the first node flagged primary. If no node is
                        // primary, FirstOrDefault yields 0, and only lists whose JobId is 0 are
                        // treated as the primary side.
                        int primaryJobID = m_referenceFetcher.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();

                        // Holds only the primary job's lists. It is filled after the key list is
                        // built and searched later by index to find the primary copy of each key.
                        List<List> lstContentMetadataList = new List<List>();
                        List<ListProperty> lstwebGallery;
                        var arrProperty = new List<ListProperty>();

                        // When compareDataModelList is null, no keys are built and the loops below
                        // do nothing. The tables are still cleared by the final save.
                        if (m_referenceFetcher.compareDataModelList != null)
                        {
                            if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                            {
                                // Keys for agents that differ use Title with ParentWebUrl stored
                                // in Url, since list IDs are not compared across agents in this
                                // mode. The same-agent branch keys on list ID only.
                                lstwebGallery = m_referenceFetcher.compareDataModelList.Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                            }
                            else
                            {
                                lstwebGallery = m_referenceFetcher.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID }).ToList();
                            }

                            // A linear Count over the accepted keys drops repeats, keeping the
                            // first ListProperty seen for each key. At scope 3, that first entry's
                            // Url is kept even though matching ignores it.
                            foreach (var lstproperty in lstwebGallery)
                            {
                                var property = false;
                                if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                                {
                                    // Scope 3 matches on the title alone; any other scope also
                                    // matches on each list's own parent web.
                                    if (m_referenceFetcher._settings[0].Scope == 3)
                                        property = arrProperty.Where(lst => lst.Title == lstproperty.Title).Count() > 0;
                                    else
                                        property = arrProperty.Where(lst => lst.Url == lstproperty.Url && lst.Title == lstproperty.Title).Count() > 0;
                                }
                                else
                                {
                                    property = arrProperty.Where(lst => lst.Id == lstproperty.Id).Count() > 0;
                                }
                                if (!property)
                                {
                                    arrProperty.Add(lstproperty);
                                }
                            }

                            // Uses the original compareDataModelList rather than the de-duplicated
                            // keys, so several primary lists can share one key. FindIndex below
                            // then picks the first of them.
                            lstContentMetadataList.AddRange(m_referenceFetcher.compareDataModelList.Where(list => list.JobId == primaryJobID));
                        }

                        //Step 1:
                        HashSet<ListProperty> lstHashFinal = new HashSet<ListProperty>(arrProperty);//Remove duplicate entry from list
                        // ListProperty objects are built fresh per list, so unless ListProperty
                        // overrides equality this set removes no further entries; de-duplication
                        // comes from the arrProperty check above.
                        arrProperty = null;

                        // Each distinct key is handled independently. metaList is the primary
                        // copy's index, or -1 when the primary job has no list with this key.
                        foreach (var value in lstHashFinal)
                        {
                            List<List> lstSource = new List<List>();
                            int metaList = 0;

                            if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                            {
                                if (m_referenceFetcher._settings[0].Scope == 3)
                                    metaList = lstContentMetadataList.FindIndex(lst => lst.Title == value.Title);
                                else
                                    metaList = lstContentMetadataList.FindIndex(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title);
                            }
                            else
                            {
                                metaList = lstContentMetadataList.FindIndex(lst => lst.ID == value.Id);
                            }

                            // lstSource collects every job's copy of the list under the same key
                            // rule as metaList, including the primary copy.
                            if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                            {
                                if (m_referenceFetcher._settings[0].Scope == 3)
                                    lstSource.AddRange(m_referenceFetcher.compareDataModelList.Where(lst => lst.Title == value.Title).ToList());
                                else
                                    lstSource.AddRange(m_referenceFetcher.compareDataModelList.Where(lst => lst.ParentWebUrl == value.Url && lst.Title == value.Title).ToList());
                            }
                            else
                            {
                                lstSource.AddRange(m_referenceFetcher.compareDataModelList.Where(lst => lst.ID == value.Id).ToList());
                            }

                            foreach (var ListInfo in lstSource)
                            {
                                // The inner body runs once for each node whose JobId matches this
                                // copy. A copy whose job has no node is skipped entirely.
                                foreach (var jobNode in m_referenceFetcher.nodeInfoList)
                                {
                                    if (ListInfo.JobId != jobNode.JobId)
                                        continue;

                                    var getNames = new List<string>();

                                    // Item keys are the union over all jobs' copies of the list,
                                    // so items that exist only on a target still get a target row.
                                    // The union is built only when the current copy has metadata,
                                    // and copies without ListItemMetaDatas add no keys.
                                    if (ListInfo.ListItemMetaDatas != null)
                                    {
                                        foreach (var sourceList in lstSource.Where(l => l.ListItemMetaDatas != null))
                                        {
                                            if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                                            {
                                                // Items are keyed by ItemName when agents differ and
                                                // by the Id as a string otherwise. Later lookups in
                                                // the Id mode parse the name back with int.Parse.
                                                getNames.AddRange(sourceList.ListItemMetaDatas.Select(item => item.ItemName).ToList());
                                            }
                                            else
                                            {
                                                getNames.AddRange(sourceList.ListItemMetaDatas.Select(item => item.Id.ToString()).ToList());
                                            }

                                        }
                                    }

                                    // The HashSet merges item keys that appear in several copies.
                                    // For example, names {A,B} on the primary and {B,C} on a
                                    // target give {A,B,C}.
                                    var getName = new HashSet<string>(getNames);
                                    getNames = null;

                                    foreach (var name in getName)
                                    {
                                        // Rows are written only from the pass where ListInfo is
                                        // the first element of lstSource, compared by reference.
                                        // This way each item key is processed once per key rather
                                        // than once per copy.
                                        if (ListInfo != lstSource[0])
                                            continue;

                                        // listListItem starts as an empty non-null object and is
                                        // replaced only in the primary branch. If metaList is -1,
                                        // it stays non-null, which lets the uniqueId check further
                                        // down decide whether to link to the source row.
                                        var SourceContentMetaData = new CompareSourceListCotentMetadata();
                                        ListContentMetaData listListItem = new ListContentMetaData();

                                        // Ordering by the boolean puts the primary job's copy
                                        // first, because false sorts before true, and keeps the
                                        // other copies in their existing order. This ensures
                                        // listListItem holds the primary item before any target is
                                        // compared. Without it, targets met earlier would be
                                        // compared against the empty placeholder.
                                        foreach (var targetInfo in lstSource.OrderBy(l => l.JobId != primaryJobID))
                                        {
                                            foreach (var treeNode in m_referenceFetcher.nodeInfoList)
                                            {
                                                if (treeNode.JobId != targetInfo.JobId)
                                                    continue;

                                                // The source item is looked up in the first primary
                                                // list for this key,
                                                // lstContentMetadataList[metaList], not in
                                                // targetInfo. If that list has no ListItemMetaDatas,
                                                // the null-conditional makes listListItem null.
                                                if (treeNode.IsPrimary && metaList != -1)
                                                {
                                                    int i = 0;

                                                    if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                                                        listListItem = lstContentMetadataList[metaList].ListItemMetaDatas?.Where(lst => lst.ItemName == name).FirstOrDefault();
                                                    else
                                                        listListItem = lstContentMetadataList[metaList].ListItemMetaDatas?.Where(lst => lst.Id == int.Parse(name)).FirstOrDefault();

                                                    // The ?? -1 folds a null ListItemMetaDatas into the
                                                    // not-found case. A source row is therefore written
                                                    // only when the primary list actually contains this
                                                    // item.
                                                    if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                                                        i = lstContentMetadataList[metaList].ListItemMetaDatas?.FindIndex(item => item.ItemName == name) ?? -1;
                                                    else
                                                        i = lstContentMetadataList[metaList].ListItemMetaDatas?.FindIndex(item => item.Id == int.Parse(name)) ?? -1;

                                                    if (i != -1)
                                                    {
                                                        string relativeURL = "";

                                                        // A root web ("/") omits the web prefix and the
                                                        // space. For example, RootFolder "Docs" and Title
                                                        // "Documents" give "Docs[Documents]", while
                                                        // ParentWebUrl "/sites/hr" gives "/sites/hr/Docs
                                                        // [Documents]".
                                                        if (targetInfo.ParentWebUrl == "/")
                                                        {
                                                            relativeURL = string.Format("{0}[{1}]", targetInfo.RootFolder, targetInfo.Title);
                                                        }
                                                        else
                                                        {
                                                            relativeURL = string.Format("{0}/{1} [{2}]", targetInfo.ParentWebUrl, targetInfo.RootFolder, targetInfo.Title);
                                                        }

                                                        SourceContentMetaData.jobId = targetInfo.JobId;
                                                        SourceContentMetaData.ListId = targetInfo.ID;
                                                        SourceContentMetaData.ListName = targetInfo.Title;
                                                        SourceContentMetaData.ListUrl = relativeURL;
                                                        SourceContentMetaData.ListUniqueId = targetInfo.uniqueId;
                                                        SourceContentMetaData.ListContentMetadataId = listListItem.Id.ToString();
                                                        SourceContentMetaData.ListContentMetadataUniqueId = listListItem.uniqueId;
                                                        SourceContentMetaData.ListContentMetadataName = listListItem.ItemName;
                                                        SourceContentMetaData.ParentWebUrl = targetInfo.ParentWebUrl;
                                                        SourceContentMetaData.ImageUrl = targetInfo.ImageUrl;
                                                        SourceContentMetaData.ContentType = listListItem.ContentType;

                                                        // Save to Source
                                                        context.SourceListContentMetadatas.Add(SourceContentMetaData);
                                                        // Each row is saved as soon as it is added. The
                                                        // first such save also commits the table clearing
                                                        // staged at the start.
                                                        await context.SaveChangesAsync();
                                                    }
                                                }

                                                List<string> differences = null;
                                                var TargetContentMetaData = new CompareTargetListContentMetadata();
                                                ListContentMetaData targetListItem = new ListContentMetaData();

                                                // Every non-primary node matching this copy's job is
                                                // treated as a target. The primary node's copy never
                                                // produces a target row.
                                                if (!treeNode.IsPrimary)
                                                {
                                                    // targetListItem is null when this target lacks the
                                                    // item. In that case no target row is written for
                                                    // it, although the differences below may still be
                                                    // computed.
                                                    if (m_referenceFetcher._agentType == AgentType.DifferentAgent)
                                                        targetListItem = targetInfo.ListItemMetaDatas?.Where(lst => lst.ItemName == name).FirstOrDefault();
                                                    else
                                                        targetListItem = targetInfo.ListItemMetaDatas?.Where(lst => lst.Id == int.Parse(name)).FirstOrDefault();

                                                    // Differences are computed only when the primary
                                                    // side has both the list and the item. Otherwise the
                                                    // list stays null and the target row gets no Flag.
                                                    if (metaList != -1 && listListItem != null)
                                                    {
                                                        var sourceViewModel = new ListItemMetaDataViewModel(listListItem);
                                                        var targetViewModel = new ListItemMetaDataViewModel(targetListItem);
                                                        differences = ListItemMetaDataViewModelExtension.GetDifference(sourceViewModel, targetViewModel);
                                                    }

                                                    // Only items present on the target get a row. An
                                                    // item missing from the target produces no target
                                                    // row, and it only has a source row if the primary
                                                    // holds it.
                                                    if (targetListItem != null)
                                                    {
                                                        string targetRelativeURL = "";

                                                        if (targetInfo.ParentWebUrl == "/")
                                                        {
                                                            targetRelativeURL = string.Format("{0}[{1}]", targetInfo.RootFolder, targetInfo.Title);
                                                        }
                                                        else
                                                        {
                                                            targetRelativeURL = string.Format("{0}/{1} [{2}]", targetInfo.ParentWebUrl, targetInfo.RootFolder, targetInfo.Title);
                                                        }

                                                        TargetContentMetaData.jobId = targetInfo.JobId;
                                                        TargetContentMetaData.ListId = targetInfo.ID;
                                                        TargetContentMetaData.ListName = targetInfo.Title;
                                                        TargetContentMetaData.ListUrl = targetRelativeURL;
                                                        TargetContentMetaData.ListUniqueId = targetInfo.uniqueId;
                                                        TargetContentMetaData.ListContentMetadataId = targetListItem.Id.ToString();
                                                        TargetContentMetaData.ListContentMetadataUniqueId = targetListItem.uniqueId;
                                                        TargetContentMetaData.ListContentMetadataName = targetListItem.ItemName;
                                                        TargetContentMetaData.ParentWebUrl = targetInfo.ParentWebUrl;
                                                        TargetContentMetaData.ImageUrl = targetInfo.ImageUrl;
                                                        TargetContentMetaData.ContentType = targetListItem.ContentType;

                                                        // The target row points to the source row only when
                                                        // a primary item was resolved and the source
                                                        // object's uniqueId is not 0. This keeps the link
                                                        // off a source object that was never filled in for
                                                        // this item.
                                                        if (listListItem != null && SourceContentMetaData.uniqueId != 0)
                                                            TargetContentMetaData.SourceListContentMetadata = SourceContentMetaData;

                                                        // Joins the differences with commas and drops the
                                                        // trailing one. For example, ["Title","Modified"]
                                                        // becomes "Title,Modified,", which is trimmed to
                                                        // "Title,Modified". An empty or null list leaves
                                                        // Difference unset.
                                                        string difference = "";
                                                        if (differences != null)
                                                        {
                                                            foreach (var diff in differences)
                                                            {
                                                                difference = difference + diff + ",";
                                                            }
                                                        }

                                                        if (difference != "")
                                                        {
                                                            string trimmedDifference = difference.Substring(0, difference.Length - 1);
                                                            TargetContentMetaData.Difference = trimmedDifference;
                                                        }

                                                        // An empty difference list gives "Same" and a
                                                        // non-empty one gives "Different". When no
                                                        // comparison ran, differences stays null and Flag is
                                                        // left unset.
                                                        if (differences != null)
                                                        {
                                                            if (differences.Count > 0)
                                                                TargetContentMetaData.Flag = "Different";
                                                            else
                                                                TargetContentMetaData.Flag = "Same";
                                                        }

                                                        // Save to Target
                                                        context.TargetListContentMetadatas.Add(TargetContentMetaData);
                                                        await context.SaveChangesAsync();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (System.Exception ex)
                    {
                        // Any exception abandons all remaining keys and items. Rows already saved
                        // stay in the tables, and the error is only logged.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "List Content with metadata", ex);
                    }

                    //Step 2:
                    finally
                    {
                        // This save runs whether or not an exception occurred. It commits the
                        // staged clearing when nothing else was saved, and then the node type is
                        // registered regardless of how many rows were written.
                        context.SaveChanges();
                        m_referenceFetcher.dictionarynodes.Add(SPTreeNodeType.TargetSiteListWithMetadata, "List Content with Metadata");
                    }


                }
            }
            #endregion ITracker Members
        }
    }
}
