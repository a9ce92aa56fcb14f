/*
 * Loads the stored scan data for several selected jobs and prepares a tree grid that shows those
 * jobs side by side. StartInventory sorts the job settings by UniqueId and makes the first one the
 * primary job for every setting. For each job it then appends that job's farm, web application,
 * site collection, web and list rows to shared lists, and adds one grid column through the WPF
 * dispatcher. After that the combined lists are sorted, and SortTreeObjects, LoadTracker and
 * RecursiveCall run in that order. Finally finalizationTracking is queued on the dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.Serialization.Json;
using System.Windows;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Loads every selected scan job into shared per-level lists and adds one read-only tree
        /// column per job, then builds the tree. It reports failures only through the log below.
        /// </summary>
        private async Task StartInventory()
        {
            // These two lines run before the try block. An exception here goes to the caller
            // instead of the log below, and finalizationTracking is not queued.
            this._agentType = this.FindAgentType();
            this._spCtx = new SharePointContext(this.DBConnectionString.GetConnectionString());

            try
            {
                Cursor.Current = Cursors.WaitCursor;
                var node = new SPCompareTreeNode();
                // Sorting puts the smallest UniqueId first. For ids 7, 3 and 5 the order becomes
                // 3, 5, 7, and job 3 becomes the primary.
                _settings = _settings.OrderBy(m => m.UniqueId).ToList();
                // With an empty _settings list the lambda never runs, so _settings[0] is not read
                // here. The loop below then adds nothing.
                _settings.ForEach(m => m.PrimaryJobId = _settings[0].UniqueId);

                foreach (var setting in _settings)
                {
                    #region Advanced
                    // The rows of all jobs build up in the same lists and are told apart only by
                    // JobId. Farms is the one query without AsNoTracking, so its entities stay
                    // tracked by _spCtx.
                    this.compareDataModelFarm.AddRange(await _spCtx.Farms.Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    this.WebApplicationCollection.AddRange(await this._spCtx.WebApplications.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    this.SiteCollectionCollection.AddRange(await this._spCtx.SiteCollections.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    this.compareDataModelWebs.AddRange(await this._spCtx.Webs.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    this.compareDataModelList.AddRange(await this._spCtx.Lists.AsNoTracking().Where(m => m.JobId == setting.UniqueId).ToListAsync());
                    #endregion
                    #region TEST
                    // nodeInfoList gets one entry per job in the same iteration as its column.
                    // That keeps the entry order matching the column order.
                    var subTreeInformation = new SPTreeNodeInformation();
                    subTreeInformation.JobId = setting.UniqueId;
                    subTreeInformation.Family = (Pelvera.SPInsight.Core.SPVersionFamily)setting.Version;
                    subTreeInformation.Scope = setting.Scope;

                    // This synchronous query runs for every job, not only the primary. It gives
                    // the StartTime of the first SiteDetails row for the job, or null when the job
                    // has none.
                    string primaryStartTime = this._spCtx.SiteDetails.Where(m => m.JobId == setting.UniqueId).Select(m => m.StartTime).FirstOrDefault();

                    // This is a reference comparison, so only the first sorted setting takes this
                    // branch. Apart from IsPrimary, both branches build the same column.
                    if (_settings[0] == setting)
                    {
                        subTreeInformation.IsPrimary = true;
                        DateTime start = setting.TaskStarted;
                        var column = new TreeGridColumn();
                        // For T301 jobs with a non-empty stored start time, the label shows that
                        // string as it is. Otherwise it shows TaskStarted converted to local time.
                        // Name has no space before the bracket, while HeaderText has one.
                        if (setting.JobType == "T301" && primaryStartTime != ""  && primaryStartTime != null)
                        {
                            column.Name = string.Format("{0}[{1}]", setting.TaskName, primaryStartTime);
                            column.HeaderText = string.Format("{0} [{1}]", setting.TaskName, primaryStartTime);
                        }
                        else
                        {
                            column.Name = string.Format("{0}[{1}]", setting.TaskName, start.ToLocalTime());
                            column.HeaderText = string.Format("{0} [{1}]", setting.TaskName, start.ToLocalTime());
                        }
                        column.CellTemplate = new TreeGridCell();
                        column.ReadOnly = true;
                        // Awaiting the dispatcher operation waits until the column has been added
                        // on the UI thread. This keeps the columns in job order.
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { this._treeGridView.Columns.Add(column); }));
                        this.nodeInfoList.Add(subTreeInformation);
                    }
                    else
                    {
                        DateTime start = setting.TaskStarted;
                        var column = new TreeGridColumn();
                        if (setting.JobType == "T301" && primaryStartTime != "" && primaryStartTime != null)
                        {
                            column.Name = string.Format("{0}[{1}]", setting.TaskName, primaryStartTime);
                            column.HeaderText = string.Format("{0} [{1}]", setting.TaskName, primaryStartTime);
                        }
                        else
                        {
                            column.Name = string.Format("{0}[{1}]", setting.TaskName, start.ToLocalTime());
                            column.HeaderText = string.Format("{0} [{1}]", setting.TaskName, start.ToLocalTime());
                        }
                        
                        column.CellTemplate = new TreeGridCell();
                        column.ReadOnly = true;
                        await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => { this._treeGridView.Columns.Add(column); }));
                        this.nodeInfoList.Add(subTreeInformation);
                    }

                    #endregion

                }

                // Each sort orders the combined rows of all jobs by uniqueId. SortTreeObjects,
                // LoadTracker and RecursiveCall run after the sorting.
                if (this.compareDataModelFarm != null)
                    this.compareDataModelFarm = this.compareDataModelFarm.OrderBy(m => m.uniqueId).ToList();

                if (this.WebApplicationCollection != null)
                    this.WebApplicationCollection = this.WebApplicationCollection.OrderBy(m => m.uniqueId).ToList();

                if (this.SiteCollectionCollection != null)
                    this.SiteCollectionCollection = this.SiteCollectionCollection.OrderBy(m => m.uniqueId).ToList();

                if (this.compareDataModelWebs != null)
                    this.compareDataModelWebs = this.compareDataModelWebs.OrderBy(m => m.uniqueId).ToList();

                if (this.compareDataModelList != null)
                    this.compareDataModelList = this.compareDataModelList.OrderBy(m => m.uniqueId).ToList();

                SortTreeObjects();

                LoadTracker();

                RecursiveCall();

                // _isRenderCompleted is set on the UI thread only after the tree calls above have
                // returned.
                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this._isRenderCompleted = true;
                }));                
                Cursor.Current = Cursors.Arrow;
            }
            catch (Exception ex)
            {

                // The exception is logged and not rethrown, so the returned task still completes
                // normally.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ChangeTrackerForm", "DifferenceViewerForm_Load()", ex);
            }

            // This line sits outside the try block, so it is queued both after success and after a
            // logged exception.
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(this.finalizationTracking));
        }
    }
}
