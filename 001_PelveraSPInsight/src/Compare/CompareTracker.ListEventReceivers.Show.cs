/*
 * Fills the tree grid of the compare view with list event receivers: one root row per list, one
 * child row per receiver, and one column per compared job. ShowData first moves itself onto the
 * grid's UI thread. It then reads four kinds of receiver from the SharePointContext database
 * (source-only, target-only, Different and Same) and keeps each kind only when it is enabled in
 * the tree list view's track-changes set. The resulting view models are matched to lists in the
 * tracker's compareDataModelList and reduced to a set of distinct list keys. For each key it adds
 * a root row with the list title in each job's column, then a child row per receiver. Each child
 * row holds the receiver name under the job that has it, turns red when flagged Different, and
 * keeps ComparisonDetails sorted by job in its Tag.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.IO;
using System.Linq;
using Pelvera.SPInsight.Compare;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;


namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ListEventReceiverTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Builds everything from the database and the tracker's state: the _treelistView
            /// track-changes set, _agentType, _settings[0].Scope, compareDataModelList and
            /// nodeInfoList. Being async void, it returns to its caller at the first await, and
            /// callers cannot await its completion; failures surface only through the catch at the
            /// end.
            /// </summary>
            public async void ShowData(AgentType _agentType, List<CompareEventRecieverViewModel> _listEventRecieverData, List<CompareListColumnViewModel> _fieldData, List<CompareListContentTypeViewModel> _contenttypeData, List<CompareListViewModel> _listData, List<CompareEventRecieverViewModel> _compareLstVM)
            {
                try
                {
                    // Grid controls must be touched on the thread that created them. From any
                    // other thread, the same call is queued there with identical arguments and
                    // this invocation ends, so the rest of the method runs on the UI thread.
                    if (this.compareTracker._treeGridView.InvokeRequired)
                    {
                        this.compareTracker._treeGridView.BeginInvoke(new Action(() => ShowData(_agentType, _listEventRecieverData, _fieldData, _contenttypeData, _listData, _compareLstVM)));
                        return;
                    }
                    // Clearing first makes each call replace the whole tree, so rows from an
                    // earlier run are never mixed with the new ones.
                    this.compareTracker._treeGridView.Nodes.Clear();

                    // Used at the Different and Same steps so that a source-side view model is not
                    // added twice when several targets link to the same source receiver. What
                    // counts as equal is decided by CompareListEventRecieverComparer.
                    var comparerlst = new CompareListEventRecieverComparer();

                    // The two deferred queries below are enumerated only in the category loops
                    // further down. All the grid-building therefore has to stay inside this using,
                    // since enumerating them after the closing brace would use a disposed context.
                    using (var context = new SharePointContext(this.compareTracker.DBConnectionString.GetConnectionString()))
                    {
                        List<CompareTargetListEventReciever> _targetDiff = new List<CompareTargetListEventReciever>();
                        List<CompareTargetListEventReciever> _targetSame = new List<CompareTargetListEventReciever>();
                        // Source receivers with no linked target receiver, that is, present only
                        // on the source side. The query is deferred and runs when the Source loop
                        // enumerates it.
                        var _sourceEventReceivers = context.SourceListEventRecievers
                            .Where(source => source.TargetedListEventRecievers.Count == 0).Distinct();
                        // Target receivers whose linked source receiver's uniqueId is not among
                        // the source receivers' uniqueIds, that is, present only on the target
                        // side. The query is also deferred, until the Target loop.
                        var _targetEventReceivers = context.TargetListEventRecievers.Where(targetListEventReciever =>
                            !context.SourceListEventRecievers.Select(sourceListEventReciever => sourceListEventReciever.uniqueId)
                                .Contains(targetListEventReciever.SourceListEventReciever.uniqueId)).Distinct();
                        // Targets flagged as the literal strings "Different" or "Same" that have a
                        // linked source. ToList materializes both here, so the later loops work on
                        // in-memory lists.
                        var _targetDiffQuery = context.TargetListEventRecievers.Where(m=>m.Flag == "Different" && m.SourceListEventReciever != null).AsEnumerable().Select(m => m);
                        var _targetSameQuery = context.TargetListEventRecievers.Where(m=>m.Flag == "Same" && m.SourceListEventReciever != null).AsEnumerable().Select(m => m);
                        _targetDiff = _targetDiffQuery.ToList();
                        _targetSame = _targetSameQuery.ToList();
                        // Collects the row candidates from every enabled category; the later steps
                        // group these by list and then by receiver.
                        var listEventRecieversmodel = new List<CompareEventRecieverViewModel>();

                        // A category is added only when its ShowTrackChangesType is in
                        // _trackChangesType. With none selected, the list stays empty, no keys are
                        // built and the grid remains cleared.
                        if (this.compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Source))
                        {
                            // Source-only entries are mapped without Flag or Difference, so their
                            // rows are never coloured red and their ComparisonDetails get no
                            // differences.
                            foreach (var item in _sourceEventReceivers)
                            {
                                CompareEventRecieverViewModel _listeventReceiversmodel = new CompareEventRecieverViewModel();
                                _listeventReceiversmodel.ListId = item.ListId;
                                _listeventReceiversmodel.ListName = item.ListName;
                                _listeventReceiversmodel.ListUniqueId = item.ListUniqueId;
                                _listeventReceiversmodel.ListEventRecieverId = item.ListEventRecieverId;
                                _listeventReceiversmodel.ListEventRecieverName = item.ListEventRecieverName;
                                _listeventReceiversmodel.ListEventRecieverUniqueId = item.ListEventRecieverUniqueId;
                                _listeventReceiversmodel.ParentWebUrl = item.ParentWebUrl;
                                _listeventReceiversmodel.ImageUrl = item.ImageUrl;
                                _listeventReceiversmodel.JobId = item.jobId;
                                listEventRecieversmodel.Add(_listeventReceiversmodel);
                            }
                        }

                        // Each Different target contributes two entries: its linked source
                        // receiver and the target itself. Later both land in the same receiver
                        // row, each in its own job's column.
                        if (this.compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Different))
                        {
                            foreach (var item in _targetDiff)
                            {
                                if (item != null)
                                {
                                    if (item.SourceListEventReciever != null)
                                    {
                                        CompareEventRecieverViewModel _listeventReceiversmodel1 = new CompareEventRecieverViewModel();
                                        _listeventReceiversmodel1.ListId = item.SourceListEventReciever.ListId;
                                        _listeventReceiversmodel1.ListName = item.SourceListEventReciever.ListName;
                                        _listeventReceiversmodel1.ListUniqueId = item.SourceListEventReciever.ListUniqueId;
                                        _listeventReceiversmodel1.ListEventRecieverId = item.SourceListEventReciever.ListEventRecieverId;
                                        _listeventReceiversmodel1.ListEventRecieverName = item.SourceListEventReciever.ListEventRecieverName;
                                        _listeventReceiversmodel1.ListEventRecieverUniqueId = item.SourceListEventReciever.ListEventRecieverUniqueId;
                                        _listeventReceiversmodel1.ParentWebUrl = item.SourceListEventReciever.ParentWebUrl;
                                        _listeventReceiversmodel1.ImageUrl = item.SourceListEventReciever.ImageUrl;
                                        _listeventReceiversmodel1.JobId = item.SourceListEventReciever.jobId;

                                        // Without this check, a source receiver shared by several
                                        // targets would be added once per target. The copies would
                                        // overwrite each other's cell in the same row and column
                                        // and add extra ComparisonDetails to the row's Tag.
                                        if (!listEventRecieversmodel.Contains(_listeventReceiversmodel1, comparerlst))
                                        {
                                            listEventRecieversmodel.Add(_listeventReceiversmodel1);
                                        }
                                    }
                                    // The target-side entry is always added and keeps Flag and
                                    // Difference. Difference is a comma-separated string that is
                                    // later split into ComparisonDetails.differences.
                                    CompareEventRecieverViewModel _listeventReceiversmodel = new CompareEventRecieverViewModel();
                                    _listeventReceiversmodel.ListId = item.ListId;
                                    _listeventReceiversmodel.ListName = item.ListName;
                                    _listeventReceiversmodel.ListUniqueId = item.ListUniqueId;
                                    _listeventReceiversmodel.ListEventRecieverId = item.ListEventRecieverId;
                                    _listeventReceiversmodel.ListEventRecieverName = item.ListEventRecieverName;
                                    _listeventReceiversmodel.ListEventRecieverUniqueId = item.ListEventRecieverUniqueId;
                                    _listeventReceiversmodel.JobId = item.jobId;
                                    _listeventReceiversmodel.Flag = item.Flag;
                                    _listeventReceiversmodel.Difference = item.Difference;
                                    _listeventReceiversmodel.ParentWebUrl = item.ParentWebUrl;
                                    _listeventReceiversmodel.ImageUrl = item.ImageUrl;
                                    listEventRecieversmodel.Add(_listeventReceiversmodel);
                                }
                            }
                        }

                        // Mirrors the Different branch: the source entry is checked with the
                        // comparer and the target entry is always added. These rows keep the
                        // default colour because only a "Different" flag turns a row red.
                        if (this.compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Same))
                        {
                            foreach (var item in _targetSame)
                            {
                                if (item != null)
                                {
                                    if (item.SourceListEventReciever != null)
                                    {
                                        CompareEventRecieverViewModel _listeventReceiversmodel1 = new CompareEventRecieverViewModel();
                                        _listeventReceiversmodel1.ListId = item.SourceListEventReciever.ListId;
                                        _listeventReceiversmodel1.ListName = item.SourceListEventReciever.ListName;
                                        _listeventReceiversmodel1.ListUniqueId = item.SourceListEventReciever.ListUniqueId;
                                        _listeventReceiversmodel1.ListEventRecieverId = item.SourceListEventReciever.ListEventRecieverId;
                                        _listeventReceiversmodel1.ListEventRecieverName = item.SourceListEventReciever.ListEventRecieverName;
                                        _listeventReceiversmodel1.ListEventRecieverUniqueId = item.SourceListEventReciever.ListEventRecieverUniqueId;
                                        _listeventReceiversmodel1.ParentWebUrl = item.SourceListEventReciever.ParentWebUrl;
                                        _listeventReceiversmodel1.ImageUrl = item.SourceListEventReciever.ImageUrl;
                                        _listeventReceiversmodel1.JobId = item.SourceListEventReciever.jobId;

                                        if (!listEventRecieversmodel.Contains(_listeventReceiversmodel1, comparerlst))
                                        {
                                            listEventRecieversmodel.Add(_listeventReceiversmodel1);
                                        }
                                    }

                                    CompareEventRecieverViewModel _listeventReceiversmodel = new CompareEventRecieverViewModel();
                                    _listeventReceiversmodel.ListId = item.ListId;
                                    _listeventReceiversmodel.ListName = item.ListName;
                                    _listeventReceiversmodel.ListUniqueId = item.ListUniqueId;
                                    _listeventReceiversmodel.ListEventRecieverId = item.ListEventRecieverId;
                                    _listeventReceiversmodel.ListEventRecieverName = item.ListEventRecieverName;
                                    _listeventReceiversmodel.ListEventRecieverUniqueId = item.ListEventRecieverUniqueId;
                                    _listeventReceiversmodel.JobId = item.jobId;
                                    _listeventReceiversmodel.Flag = item.Flag;
                                    _listeventReceiversmodel.Difference = item.Difference;
                                    _listeventReceiversmodel.ParentWebUrl = item.ParentWebUrl;
                                    _listeventReceiversmodel.ImageUrl = item.ImageUrl;
                                    listEventRecieversmodel.Add(_listeventReceiversmodel);
                                }
                            }
                        }


                        // Target-only receivers are added as they are, with their Flag and
                        // Difference and without any duplicate check.
                        if (this.compareTracker._treelistView._trackChangesType.Contains(ShowTrackChangesType.Target))
                        {
                            foreach (var item in _targetEventReceivers)
                            {
                                CompareEventRecieverViewModel _listeventReceiversmodel = new CompareEventRecieverViewModel();
                                _listeventReceiversmodel.ListId = item.ListId;
                                _listeventReceiversmodel.ListName = item.ListName;
                                _listeventReceiversmodel.ListUniqueId = item.ListUniqueId;
                                _listeventReceiversmodel.ListEventRecieverId = item.ListEventRecieverId;
                                _listeventReceiversmodel.ListEventRecieverName = item.ListEventRecieverName;
                                _listeventReceiversmodel.ListEventRecieverUniqueId = item.ListEventRecieverUniqueId;
                                _listeventReceiversmodel.JobId = item.jobId;
                                _listeventReceiversmodel.Flag = item.Flag;
                                _listeventReceiversmodel.Difference = item.Difference;
                                _listeventReceiversmodel.ParentWebUrl = item.ParentWebUrl;
                                _listeventReceiversmodel.ImageUrl = item.ImageUrl;
                                listEventRecieversmodel.Add(_listeventReceiversmodel);
                            }
                        }

                        // Distinct list keys, each of which becomes one root row. With
                        // DifferentAgent a key is a title plus a parent web URL, or the title
                        // alone when Scope is 3; otherwise it is the list ID.
                        var _siteListUrls = new List<ListProperty>();

                        foreach (var _item in listEventRecieversmodel)
                        {
                            List<ListProperty> _webListsUrl;
                            // The DifferentAgent branch matches view models to lists by ListName
                            // and ParentWebUrl, and every other agent type matches by ListId. The
                            // same split recurs in each lookup below, so a change to the key must
                            // be made in all of them or receivers will stop lining up with their
                            // lists.
                            if (this.compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                _webListsUrl = this.compareTracker.compareDataModelList.Where(lst => lst.Title == _item.ListName && lst.ParentWebUrl == _item.ParentWebUrl).Select(lst => new ListProperty()
                                {
                                    Title = lst.Title,
                                    Url = lst.ParentWebUrl
                                }).ToList();
                            }
                            else
                            {
                                // Only Id is filled here, so for these keys Title and Url stay
                                // unset and every later lookup uses Id alone.
                                _webListsUrl = this.compareTracker.compareDataModelList.Where(lst => lst.ID == _item.ListId).Select(lst => new ListProperty()
                                {
                                    Id = lst.ID
                                }).ToList();
                            }

                            // One view model can match several lists, for example the same title
                            // under the same parent web in both a source job and a target job.
                            // Each match is offered to the dedupe, which keeps only the first.
                            foreach (var _listProperty in _webListsUrl)
                            {
                                bool blnIsListCacheAvailable = false;
                                if (this.compareTracker._agentType == AgentType.DifferentAgent)
                                {
                                    // At Scope 3 the dedupe compares titles alone. For example,
                                    // "Tasks" under /a and under /b gives one key at Scope 3 and
                                    // two keys otherwise.
                                    if (this.compareTracker._settings[0].Scope == 3)
                                    {
                                        blnIsListCacheAvailable = _siteListUrls.Where(m => m.Title == _listProperty.Title).Count() > 0;
                                    }
                                    else
                                    {
                                        blnIsListCacheAvailable = _siteListUrls.Where(m => m.Title == _listProperty.Title && m.Url == _listProperty.Url).Count() > 0;
                                    }

                                }
                                else
                                {
                                    blnIsListCacheAvailable = _siteListUrls.Where(m => m.Id == _listProperty.Id).Count() > 0;
                                }
                                // This linear check is the real dedupe. ListProperty is added only
                                // when no equal key is already present.
                                if (!blnIsListCacheAvailable)
                                {
                                    _siteListUrls.Add(_listProperty);
                                }
                            }
                        }

                        // The HashSet only removes duplicates if ListProperty overrides equality.
                        // The list is already unique by the keys checked above.
                        var _uniqueListUrls = new HashSet<ListProperty>(_siteListUrls);

                        foreach (var _listProperty in _uniqueListUrls)
                        {
                            // Every list that shares this key. Lists from different jobs share one
                            // root row and fill separate columns of it.
                            var _spLists = new List<List>();
                            if (this.compareTracker._agentType == AgentType.DifferentAgent)
                            {
                                // At Scope 3 this gathers same-titled lists from every parent web
                                // into one root row, in line with how the keys were deduped above.
                                if (this.compareTracker._settings[0].Scope == 3)
                                {
                                    _spLists = this.compareTracker.compareDataModelList.Where(m => m.Title == _listProperty.Title).AsEnumerable().ToList();
                                }
                                else
                                {
                                    _spLists = this.compareTracker.compareDataModelList.Where(m => m.Title == _listProperty.Title && m.ParentWebUrl == _listProperty.Url).AsEnumerable().ToList();
                                }
                            }
                            else
                            {
                                _spLists = this.compareTracker.compareDataModelList.Where(m => m.ID == _listProperty.Id).AsEnumerable().ToList();
                            }

                            // The root row is added before any list is checked, so a key whose
                            // lists match no job in nodeInfoList still leaves an empty row.
                            TreeGridNode _rootNode = null;
                            if (this.compareTracker._treeGridView.InvokeRequired)
                            {
                                // Awaiting the dispatcher operation waits until the queued Add has
                                // run, so _rootNode is assigned before the loop below reads it.
                                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => _rootNode = this.compareTracker._treeGridView.Nodes.Add("")));
                            }
                            else
                            {
                                _rootNode = this.compareTracker._treeGridView.Nodes.Add("");
                            }

                            foreach (var _list in _spLists)
                            {
                                // The column index follows position in nodeInfoList, one column
                                // per job. It advances for every entry, matched or not, so each
                                // list's title lands in the column of its own job.
                                int _colIndex = 0;
                                foreach (var _listUrl in this.compareTracker.nodeInfoList)
                                {
                                    // For example, with nodeInfoList jobs [7, 9] and a list from
                                    // job 9, the title goes into column 1, and column 0 keeps
                                    // whatever another list of this key wrote there.
                                    if (_list.JobId == _listUrl.JobId)
                                    {
                                        string strTitle = "";
                                        // Lists whose parent web is "/" show "RootFolder[Title]"
                                        // with no space. Others show "RootFolder [Title]" at Scope
                                        // 3, and outside Scope 3 they are also prefixed with their
                                        // parent web URL.
                                        if (this.compareTracker._settings[0].Scope == 3)
                                        {
                                            if (_list.ParentWebUrl == "/")
                                            {
                                                strTitle = string.Format("{0}[{1}]", _list.RootFolder, _list.Title);
                                            }
                                            else
                                            {
                                                strTitle = string.Format("{0} [{1}]", _list.RootFolder, _list.Title);
                                            }

                                        }
                                        else
                                        {
                                            if (_list.ParentWebUrl == "/")
                                            {
                                                strTitle = string.Format("{0}[{1}]", _list.RootFolder, _list.Title);
                                            }
                                            else
                                            {
                                                // For example, ParentWebUrl "/sites/hr", RootFolder
                                                // "Docs" and Title "Documents" give "/sites/hr/Docs
                                                // [Documents]".
                                                strTitle = string.Format("{0}/{1} [{2}]", _list.ParentWebUrl, _list.RootFolder, _list.Title);
                                            }
                                        }

                                        // The image key is the file name from ImageUrl, cut at the
                                        // first '?'. It is looked up by key in _imageList and set
                                        // once per matching list, so with several lists the last
                                        // one's image stays.
                                        _rootNode.Image = this.compareTracker._imageList.Images[Path.GetFileName(_list.ImageUrl).Split('?').First()];

                                        // Builds the tooltip URL as SiteUrl + "/" + RootFolder for
                                        // the entry equal to _list. The lookup depends on _list
                                        // having been taken from compareDataModelList above.
                                        var _firstOrDefault = this.compareTracker.compareDataModelList.Where(m => m == _list).Select(m => new
                                        {
                                            Url = m.SiteUrl + "/" + m.RootFolder
                                        }).FirstOrDefault();

                                        _rootNode.Cells[_colIndex].Value = strTitle;
                                        _rootNode.Cells[_colIndex].ToolTipText = _firstOrDefault.Url;

                                        // Receiver rows are built only when the list has a
                                        // ListEventReceivers collection. Its contents are not read
                                        // here; the rows come from listEventRecieversmodel.
                                        if (_list.ListEventReceivers != null)
                                        {
                                            // Keys of the receivers that belong to this list:
                                            // receiver names with DifferentAgent, receiver IDs
                                            // otherwise. They follow the same key rule as the
                                            // filter further down.
                                            List<string> listIdCols = new List<string>();
                                            foreach (var item in listEventRecieversmodel)
                                            {
                                                if (this.compareTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (this.compareTracker._settings[0].Scope == 3)
                                                    {
                                                        if (item.ListName == _list.Title)
                                                        {
                                                            listIdCols.Add(item.ListEventRecieverName);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (item.ParentWebUrl == _list.ParentWebUrl && item.ListName == _list.Title)
                                                        {
                                                            listIdCols.Add(item.ListEventRecieverName);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (item.ListId == _list.ID)
                                                    {
                                                        listIdCols.Add(item.ListEventRecieverId);
                                                    }
                                                }


                                            }
                                            // One child row per distinct key. For example, a
                                            // receiver named "ItemAddedHandler" present in both
                                            // source and target yields one key, so one row with a
                                            // cell in each job's column.
                                            var lst = new HashSet<string>(listIdCols);

                                            foreach (var listColumn in lst)
                                            {
                                                var _lstComparisonDetails = new List<ComparisonDetails>();
                                                // Child rows are built only while the first list of
                                                // this key is handled. A receiver present in several
                                                // jobs therefore gets one row, not one per list, and
                                                // its per-job cells are filled from lstFiltered
                                                // instead.
                                                if (_list != _spLists[0])
                                                {
                                                    continue;
                                                }
                                                int _listEvntColIndex = 0;
                                                // Every view model for this key, across all jobs;
                                                // each one is placed in the column of its own job.
                                                var lstFiltered = new List<CompareEventRecieverViewModel>();
                                                // With different agents, the filter is by receiver
                                                // name within this list's title, and outside scope 3
                                                // within its parent web as well.
                                                if (this.compareTracker._agentType == AgentType.DifferentAgent)
                                                {
                                                    if (this.compareTracker._settings[0].Scope == 3)
                                                    {
                                                        lstFiltered = listEventRecieversmodel.Where(m => m.ListEventRecieverName == listColumn && m.ListName == _list.Title).ToList();
                                                    }
                                                    else
                                                    {
                                                        lstFiltered = listEventRecieversmodel.Where(m => m.ListEventRecieverName == listColumn && m.ParentWebUrl == _list.ParentWebUrl && m.ListName == _list.Title).ToList();
                                                    }
                                                }
                                                else
                                                {
                                                    lstFiltered = listEventRecieversmodel.Where(m => m.ListEventRecieverId == listColumn).ToList();
                                                }
                                                // A key with no matching models is skipped, so no
                                                // empty child row is added for it.
                                                if (lstFiltered.Count <= 0)
                                                {
                                                    continue;
                                                }

                                                TreeGridNode _listEventReceiverRow = null;
                                                if (this.compareTracker._treeGridView.InvokeRequired)
                                                {
                                                    // As with the root row, the awaited dispatcher Add
                                                    // ensures _listEventReceiverRow is set before cells
                                                    // are written.
                                                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => _listEventReceiverRow = _rootNode.Nodes.Add("")));
                                                }
                                                else
                                                {
                                                    _listEventReceiverRow = _rootNode.Nodes.Add("");
                                                }

                                                // Walks the columns in nodeInfoList order, so
                                                // _listEvntColIndex lines up with the root row's job
                                                // columns.
                                                foreach (var item in this.compareTracker.nodeInfoList)
                                                {
                                                    foreach (var _receiverModel in lstFiltered)
                                                    {
                                                        // If two models of the same job match, the later one
                                                        // overwrites the cell text, but both still add a
                                                        // ComparisonDetails entry.
                                                        if (_receiverModel.JobId == item.JobId)
                                                        {
                                                            ComparisonDetails _comparsionDetails = new ComparisonDetails();
                                                            _comparsionDetails.Type = SPTreeNodeType.ListEventReciever;
                                                            _comparsionDetails.UniqueId = _receiverModel.ListEventRecieverUniqueId;
                                                            _comparsionDetails.JobId = _receiverModel.JobId;

                                                            // The difference string is split on commas, so
                                                            // "Name,Assembly" gives ["Name", "Assembly"]. A
                                                            // model with no Difference leaves differences unset.
                                                            if (_receiverModel.Difference != null)
                                                            {
                                                                _comparsionDetails.differences =
                                                                    _receiverModel.Difference.Split(',')
                                                                        .ToList();
                                                            }
                                                            _lstComparisonDetails.Add(_comparsionDetails);

                                                            string strReceiverTitle = _receiverModel.ListEventRecieverName;

                                                            _listEventReceiverRow.Cells[_listEvntColIndex].Value = strReceiverTitle;
                                                            // A single Different model in any column turns the
                                                            // text of the whole row red. Each row is new, so
                                                            // nothing earlier has to be reset.
                                                            if (_receiverModel.Flag == "Different")
                                                            {
                                                                _listEventReceiverRow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
                                                            }
                                                        }
                                                    }

                                                    // The cell image shows only when a receiver name was
                                                    // written for this column, so jobs without the
                                                    // receiver show a blank cell.
                                                    TreeGridCell _rowCell = _listEventReceiverRow.Cells[_listEvntColIndex] as TreeGridCell;
                                                    if (_rowCell.Value != null && _rowCell.Value != "")
                                                    {
                                                        _rowCell.ImageVisible = true;
                                                    }
                                                    else
                                                    {
                                                        _rowCell.ImageVisible = false;
                                                    }
                                                    _listEvntColIndex = _listEvntColIndex + 1;
                                                }
                                                // The row's Tag holds its ComparisonDetails ordered
                                                // by JobId, one per model placed in the row.
                                                _lstComparisonDetails = _lstComparisonDetails.OrderBy(m => m.JobId).ToList();
                                                _listEventReceiverRow.Tag = _lstComparisonDetails;
                                            }
                                        }
                                    }

                                    // Runs for every column on each pass over a list. Titles
                                    // written by earlier lists of this key stay in place, so after
                                    // the last pass every column that holds a title shows its
                                    // image.
                                    TreeGridCell _rootnodeCell = _rootNode.Cells[_colIndex] as TreeGridCell;
                                    if (_rootnodeCell.Value != null && _rootnodeCell.Value != "")
                                    {
                                        _rootnodeCell.ImageVisible = true;
                                    }
                                    else
                                    {
                                        _rootnodeCell.ImageVisible = false;
                                    }
                                    _colIndex = _colIndex + 1;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors are logged under this form and method name and are not rethrown.
                    // Nodes are added as the loops go, so the grid keeps the rows built before the
                    // failure.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LiveCompareForm", "ShowData(ListEventReceivers)", ex);
                }
            }
        }
    }
}
