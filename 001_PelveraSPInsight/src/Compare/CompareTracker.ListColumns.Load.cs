/*
 * Rebuilds the stored column comparison for the job's lists. It clears the SourceListColumns and
 * TargetListColumns tables, groups every job's lists by a list key, and for each column key writes
 * a source row from the primary job's list when that list has the column, plus a target row for
 * each other job's list that has it. Under DifferentAgent, lists match by title, plus parent web
 * URL unless scope is 3, and columns match by name; otherwise lists match by ID and columns by ID.
 * Target rows carry a Flag and a comma-joined Difference from FieldViewModel.GetDifference, and
 * link to their source row. Pending rows are saved in batches inside the loops and once more in a
 * finally block, which also registers the list-column node in _jobInfo.dictionarynodes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core;
using System.Data.Entity;
using Pelvera.Windows.Application.Logging;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Data.SqlClient;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListColumn : ITracker, IDisposable
        {
            /// <summary>
            /// Both catch blocks take every Exception and log it without rethrowing, so a failure
            /// shows only as missing rows. It reads compareDataModelList, nodeInfoList, _agentType
            /// and _settings[0].Scope from _jobInfo. _settings needs at least one entry whenever
            /// lists are present and the agent type is DifferentAgent.
            /// </summary>
            public async System.Threading.Tasks.Task Load()
            {
                try
                {
                    // The context is disposed when the using block ends, after the save and node
                    // registration in the finally block.
                    using (var context = new SharePointContext(_jobInfo.DBConnectionString.GetConnectionString()))
                    {
                        try
                        {
                            // These deletes are only staged. They reach the database with the
                            // first save, either a batch save or the one in finally, so previous
                            // results are cleared even when the loops below throw.
                            context.SourceListColumns.RemoveRange(context.SourceListColumns);
                            context.TargetListColumns.RemoveRange(context.TargetListColumns);
                            // The first node marked IsPrimary picks the job whose lists act as the
                            // comparison source. Lists of every other job are treated as targets.
                            int primaryJobID = Convert.ToInt32(_jobInfo.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault());
                            List<ListProperty> ListProperty = new List<ListProperty>();
                            List<List> _tListaddProperty = new List<List>();
                            List<ListProperty> source_tListaddProperty = new List<ListProperty>();
                            if (_jobInfo.compareDataModelList != null)
                            {
                                // Under DifferentAgent a list key holds Title and parent web URL;
                                // otherwise it holds only the list ID. Every list of every job
                                // yields one key before duplicates are removed.
                                if (_jobInfo._agentType == AgentType.DifferentAgent)
                                {
                                    ListProperty = _jobInfo.compareDataModelList.Select(lst => new ListProperty { Title = lst.Title, Url = lst.ParentWebUrl }).ToList();
                                }
                                else 
                                 {
                                    ListProperty = _jobInfo.compareDataModelList.Select(lst => new ListProperty { Id = lst.ID }).ToList();
                                }

                                // Keeps the first key of each group, so lists from several jobs
                                // that match produce one entry. With scope 3 the title alone
                                // decides, so "Documents" under "/sites/a" and "Documents" under
                                // "/sites/b" collapse into one key.
                                foreach (ListProperty lstproperty in ListProperty)
                                {
                                    bool _isExist = false;

                                    if (_jobInfo._agentType == AgentType.DifferentAgent)
                                    {
                                        if (_jobInfo._settings[0].Scope == 3)
                                        {
                                            _isExist = (source_tListaddProperty.Where(m => m.Title == lstproperty.Title).Count()) > 0;
                                        }
                                        else
                                        {
                                            _isExist = (source_tListaddProperty.Where(m => m.Title == lstproperty.Title && m.Url == lstproperty.Url).Count()) > 0;
                                        }
                                    }
                                    else
                                    {
                                        _isExist = (source_tListaddProperty.Where(m => m.Id == lstproperty.Id).Count()) > 0;
                                    }
                                    if (!_isExist)
                                    {
                                        source_tListaddProperty.Add(lstproperty);
                                    }
                                }

                                // Only primary lists are kept here. _srcListIndex indexes into
                                // this list, not into _jobInfo.compareDataModelList.
                                _tListaddProperty.AddRange(_jobInfo.compareDataModelList.Where(m => m.JobId == primaryJobID));
                            }

                            int _Cnt;
                            List<List> _sourceList = new List<List>();
                            HashSet<ListProperty> fruits; 
                            fruits = new HashSet<ListProperty>(source_tListaddProperty);
                            source_tListaddProperty = null;
                            // Each key is handled on its own. _srcListIndex finds the primary
                            // job's list for the key (-1 when the primary job has none), and
                            // _sourceList gathers the matching lists of all jobs.
                            foreach (var value in fruits)
                            {
                                _sourceList = new List<List>();
                                int _srcListIndex = 0;
                                if (_jobInfo._agentType == AgentType.DifferentAgent)
                                {
                                    if (_jobInfo._settings[0].Scope == 3)
                                    {
                                        // FindIndex returns the first match, so with several
                                        // same-titled primary lists only the first is used as the
                                        // source.
                                        _srcListIndex = _tListaddProperty.FindIndex(m => m.Title == value.Title);
                                    }
                                    else 
                                     {
                                        _srcListIndex = _tListaddProperty.FindIndex(m => m.Title == value.Title && m.ParentWebUrl == value.Url);
                                    }
                                }
                                else
                                {
                                    _srcListIndex = _tListaddProperty.FindIndex(m => m.ID == value.Id);
                                }
                                if (_jobInfo._agentType == AgentType.DifferentAgent)
                                {
                                    if (_jobInfo._settings[0].Scope == 3)
                                    {
                                        // Uses the same matching rule as the key de-duplication,
                                        // so _sourceList holds the primary list and every target
                                        // list that shares the key.
                                        _sourceList.AddRange(_jobInfo.compareDataModelList.Where(m => m.Title == value.Title).ToList());
                                    }
                                    else
                                    {
                                        _sourceList.AddRange(_jobInfo.compareDataModelList.Where(m => m.Title == value.Title && m.ParentWebUrl == value.Url).ToList());
                                    }
                                }
                                else
                                {
                                    _sourceList.AddRange(_jobInfo.compareDataModelList.Where(m => m.ID == value.Id).ToList());
                                }
                                foreach (List _list in _sourceList)
                                {
                                    // A list is processed once for each node sharing its JobId.
                                    // Lists whose job has no node in nodeInfoList are skipped.
                                    foreach (SPTreeNodeInformation Lst in _jobInfo.nodeInfoList)
                                    {
                                        if (_list.JobId == Lst.JobId)
                                        {


                                            List<string> _listoflistColumnNames = new List<string>();
                                            // Column keys come from every list in _sourceList, not
                                            // only _list, so a column found only in a target list
                                            // still gets a key. The gathering runs only when _list
                                            // itself has fields, so if the first list of
                                            // _sourceList has no ListFields, no rows are made for
                                            // this list key.
                                            if (_list.ListFields != null)
                                            {
                                                foreach (var _lst in _sourceList.Where(l => l.ListFields != null))
                                                {
                                                    if (_jobInfo._agentType == AgentType.DifferentAgent)
                                                    {
                                                        _listoflistColumnNames.AddRange(_lst.ListFields.Select(item => item.Name).ToList());

                                                    }
                                                    else 
                                                     {
                                                        _listoflistColumnNames.AddRange(_lst.ListFields.Select(item => item.Id).ToList());
                                                    }
                                                   
                                                }

                                            }
                                            HashSet<string> _fruits;
                                            // Removes repeated names or IDs. A column present in
                                            // the primary list and two target lists is therefore
                                            // compared once, not three times.
                                            _fruits = new HashSet<string>(_listoflistColumnNames);
                                            _listoflistColumnNames = null;
                                            // The batch counter restarts for each list's column
                                            // pass.
                                            _Cnt = 0;
                                            foreach (var _fruit in _fruits)
                                            {
                                                // Only the first list of _sourceList drives the
                                                // comparison, because the loop below already walks
                                                // every list in _sourceList. Running it for each
                                                // list would write the same rows again.
                                                if (_list != _sourceList[0])
                                                {
                                                    continue;
                                                }

                                                // New objects for each column key. sourceTListColumn
                                                // starts as an empty ListColumn, not null, and keeps
                                                // that value when the primary job has no list for
                                                // this key.
                                                CompareSourceListColumn sourceTListColumnItem = new CompareSourceListColumn();
                                                Pelvera.SPInsight.Core.Models.DataModels.ListColumn sourceTListColumn = new Pelvera.SPInsight.Core.Models.DataModels.ListColumn();

                                                // Ordering by the bool puts lists with JobId equal
                                                // to primaryJobID first, since false sorts before
                                                // true. OrderBy is stable, so the source column is
                                                // set before any target row compares against it.
                                                foreach (List _compareList in _sourceList.OrderBy(l => l.JobId != primaryJobID))
                                                {
                                                    foreach (SPTreeNodeInformation _node in _jobInfo.nodeInfoList)
                                                    {
                                                        if (_node.JobId != _compareList.JobId)
                                                        {
                                                            continue;
                                                        }

                                                        // A source row is possible only for a primary node,
                                                        // and only when the primary job has a list for this
                                                        // key.
                                                        if (_node.IsPrimary && !_srcListIndex.Equals(-1))
                                                        {
                                                            int _index = 0;
                                                            if (_jobInfo._agentType == AgentType.DifferentAgent)
                                                            {
                                                                // sourceTListColumn keeps this value for the later
                                                                // iterations of the inner loop. Target rows compare
                                                                // against it, as the primary list is met before the
                                                                // targets.
                                                                sourceTListColumn = _tListaddProperty[_srcListIndex].ListFields?.Where(item => item.Name == _fruit).FirstOrDefault();
                                                            }
                                                            else
                                                            {
                                                                sourceTListColumn = _tListaddProperty[_srcListIndex].ListFields?.Where(item => item.Id == _fruit).FirstOrDefault();
                                                            }
                                                            if (_jobInfo._agentType == AgentType.DifferentAgent)
                                                            {
                                                                // _index is -1 both when the primary list has no
                                                                // ListFields and when it lacks this column. In both
                                                                // cases sourceTListColumn is now null and no source
                                                                // row is written.
                                                                _index = _tListaddProperty[_srcListIndex].ListFields?.FindIndex(item => item.Name == _fruit) ?? -1;
                                                            }
                                                            else
                                                            {
                                                                _index = _tListaddProperty[_srcListIndex].ListFields?.FindIndex(item => item.Id == _fruit) ?? -1;
                                                            }
                                                            if (!_index.Equals(-1))
                                                            {
                                                                string _siteURL = "";
                                                                // A list in the root web gives "Docs[Documents]".
                                                                // With ParentWebUrl "/sites/a", RootFolder "Docs"
                                                                // and Title "Documents", the value is "/sites/a/Docs
                                                                // [Documents]", with a space before the bracket.
                                                                if (_compareList.ParentWebUrl == "/")

                                                                {
                                                                    _siteURL = String.Format("{0}[{1}]", _compareList.RootFolder, _compareList.Title);

                                                                }
                                                                else
                                                                {
                                                                    _siteURL = String.Format("{0}/{1} [{2}]", _compareList.ParentWebUrl, _compareList.RootFolder, _compareList.Title);

                                                                }

                                                                // List fields come from _compareList, which is the
                                                                // primary job's list here. Column fields come from
                                                                // the column just found in it.
                                                                sourceTListColumnItem.jobId = _compareList.JobId;
                                                                sourceTListColumnItem.ListId = _compareList.ID;
                                                                sourceTListColumnItem.ListName = _compareList.Title;
                                                                sourceTListColumnItem.ListUrl = _siteURL;
                                                                sourceTListColumnItem.ListUniqueId = _compareList.uniqueId;
                                                                sourceTListColumnItem.ListColumnId = sourceTListColumn.Id;
                                                                sourceTListColumnItem.ListColumnUniqueId = sourceTListColumn.uniqueId;
                                                                sourceTListColumnItem.ListColumnName = sourceTListColumn.Name;

                                                                sourceTListColumnItem.ParentWebUrl = _compareList.ParentWebUrl;

                                                                sourceTListColumnItem.ImageUrl = _compareList.ImageUrl;
                                                                // Add only stages the row; it is written by the next
                                                                // batch save or by the final save.
                                                                context.SourceListColumns.Add(sourceTListColumnItem);
                                                                _Cnt++;

                                                            }
                                                        }



                                                        // _difference starts null. A target whose comparison
                                                        // is skipped, as the primary lacks the list or the
                                                        // column, is stored with no Flag and no Difference.
                                                        List<string> _difference = null;
                                                        CompareTargetListColumn targetTListColumnItem = new CompareTargetListColumn();
                                                        Pelvera.SPInsight.Core.Models.DataModels.ListColumn targetTListColumn = new Pelvera.SPInsight.Core.Models.DataModels.ListColumn();

                                                        // Each non-primary node, for each of its job's lists
                                                        // in _sourceList, becomes a target compared against
                                                        // the column held in sourceTListColumn.
                                                        if (_node.IsPrimary != true)
                                                        {
                                                            if (_jobInfo._agentType == AgentType.DifferentAgent)
                                                            {
                                                                targetTListColumn = _compareList.ListFields?.Where(item => item.Name == _fruit).FirstOrDefault();
                                                            }
                                                            else
                                                            {
                                                                targetTListColumn = _compareList.ListFields?.Where(item => item.Id == _fruit).FirstOrDefault();
                                                            }

                                                            // A difference is computed only when the primary job
                                                            // has the list and its column was found.
                                                            // targetTListColumn may still be null here.
                                                            if (!_srcListIndex.Equals(-1) && sourceTListColumn != null)
                                                            {
                                                                FieldViewModel sourceFieldModel = new FieldViewModel(sourceTListColumn);
                                                                FieldViewModel targetFieldModel = new FieldViewModel(targetTListColumn);
                                                                _difference = sourceFieldModel.GetDifference(targetFieldModel);

                                                            }

                                                            // A target list without this column gets no target
                                                            // row, so a missing column leaves no row for that
                                                            // job.
                                                            if (targetTListColumn != null)
                                                            {
                                                                string _siteURL = "";
                                                                if (_compareList.ParentWebUrl == "/")

                                                                {
                                                                    _siteURL = String.Format("{0}[{1}]", _compareList.RootFolder, _compareList.Title);

                                                                }
                                                                else
                                                                {
                                                                    _siteURL = String.Format("{0}/{1} [{2}]", _compareList.ParentWebUrl, _compareList.RootFolder, _compareList.Title);

                                                                }

                                                                targetTListColumnItem.jobId = _compareList.JobId;
                                                                targetTListColumnItem.ListId = _compareList.ID;
                                                                targetTListColumnItem.ListName = _compareList.Title;
                                                                targetTListColumnItem.ListUrl = _siteURL;
                                                                targetTListColumnItem.ListUniqueId = _compareList.uniqueId;
                                                                targetTListColumnItem.ListColumnId = targetTListColumn.Id;
                                                                targetTListColumnItem.ListColumnUniqueId = targetTListColumn.uniqueId;
                                                                targetTListColumnItem.ListColumnName = targetTListColumn.Name;

                                                                targetTListColumnItem.ParentWebUrl = _compareList.ParentWebUrl;

                                                                targetTListColumnItem.ImageUrl = _compareList.ImageUrl;
                                                                // When the column was found in the primary list,
                                                                // sourceTListColumnItem is the source row added
                                                                // above for this same column key, so each target row
                                                                // points at its source.
                                                                if (sourceTListColumn != null && sourceTListColumn.uniqueId != 0)
                                                                {
                                                                    targetTListColumnItem.SourceListColumn = sourceTListColumnItem;

                                                                }
                                                                // Joins the property names with commas. For example,
                                                                // ["Title", "Required"] builds "Title,Required," and
                                                                // the trailing comma is then dropped. An empty or
                                                                // absent list leaves Difference unset.
                                                                string _result = "";
                                                                if (_difference != null)
                                                                {
                                                                    foreach (string _diff in _difference)
                                                                    {
                                                                        _result += _diff + ",";
                                                                    }
                                                                }

                                                                if (_result != "")
                                                                {
                                                                    // Drops the last character, which is the trailing
                                                                    // comma added by the loop.
                                                                    string _diff = _result.Substring(0, _result.Length - 1);
                                                                    targetTListColumnItem.Difference = _diff;
                                                                }

                                                                // Flag is Different when at least one property name
                                                                // was returned, Same for an empty list, and unset
                                                                // when no comparison ran.
                                                                if (_difference != null)
                                                                {
                                                                    if (_difference.Count > 0)
                                                                    {
                                                                        targetTListColumnItem.Flag = "Different";
                                                                    }
                                                                    else
                                                                    {
                                                                        targetTListColumnItem.Flag = "Same";
                                                                    }
                                                                }



                                                                // The row is staged and counted toward the batch
                                                                // threshold.
                                                                context.TargetListColumns.Add(targetTListColumnItem);
                                                                _Cnt++;

                                                            }
                                                        }

                                                        // Once the rows added in this pass reach 50, staged
                                                        // changes, including the earlier table clearing, are
                                                        // written before the loops continue.
                                                        if (_Cnt >= 50)
                                                        {
                                                            await context.SaveChangesAsync();
                                                            _Cnt++;
                                                        }
                                                    }
                                                }

                                            }
                                        }

                                    }


                                }

                            }


                        }
                        catch (Exception _ex)
                        {
                            // Logs and stops processing. Rows staged so far, and the table
                            // clearing, are still saved by the finally block.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "ListColumn", "Load()", _ex);
                        }
                        finally
                        {
                            // Runs after success and after failure. It writes everything still
                            // pending and records the list-column node with its caption in
                            // _jobInfo.dictionarynodes.
                            context.SaveChanges();
                            _jobInfo.dictionarynodes.Add(SPTreeNodeType.ListColumn, "List columns");
                        }
                    }
                }
                catch (Exception _ex)
                {
                    // Logs failures raised outside the inner try, such as creating the context or
                    // anything thrown by the save and node registration in the finally block.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "ListColumn", "Load()", _ex);
                }
            }
        }
    }
}
