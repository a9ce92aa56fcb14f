/*
 * Compares site permissions stored in a source database with those in a target database, then
 * fills a tree grid with one node per site and one child row per permission name.
 * GetSitePermissonCompareReport narrows both queries and runs the comparer on a background task.
 * BuildSiteNodes then turns that result list into grid rows and cells, giving each cell a tag
 * model for later clicks.
 */
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.UserControls.Advanced;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Data.Entity.Migrations;
using System.Data.Entity.Validation;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region Private Interface
        internal partial class SitePermissionTracker : ITracker, IDisposable
        {
            #region Lifecycle

            /// <summary>
            /// Holds nothing of its own to release, so disposal does nothing.
            /// </summary>
            public void Dispose()
            {
            }

            #endregion

            #region Internal Interface

            /// <summary>
            /// A null or empty site list means no site filter, and a null context means no context
            /// filter. The site filter narrows only the source query; the target query is narrowed
            /// by context alone.
            /// </summary>
            internal async Task<List<CompareSitePermissionViewModel>> GetSitePermissonCompareReport(SharePointContext context, IEnumerable<string> sites)
            {
                var comparer = new CompareSitePermissionViewModelComparer();
                IQueryable<CompareSourceSitePermission> sourceSPCompareData = dbContextManager.SourceDbContext.CompareSourceSitePermissions;

                if (sites != null && sites.Any())
                    sourceSPCompareData = sourceSPCompareData.Where(m => sites.Contains(m.SiteId));

                if (context != null)
                    sourceSPCompareData = sourceSPCompareData.Where(w => w.SPContextId == context.Id);

                IQueryable<CompareTargetSitePermission> targetSPCompareData = dbContextManager.TargetDbContext.CompareTargetSitePermissions;

                if (context != null)
                    targetSPCompareData = targetSPCompareData.Where(w => w.SPContextId == context.Id);

                // The queries are only composed up to here; the ToList calls inside the task run
                // them, so the database reads happen off the calling thread.
                return await Task.Factory.StartNew(() =>
                {
                    // Both sides are read in full into lists before comparison, and the comparer's
                    // output is copied into a new list.
                    var result = new List<CompareSitePermissionViewModel>(comparer.Compare(sourceSPCompareData.ToViewModels().ToList(), targetSPCompareData.ToViewModels().ToList()));
                    return result;
                });
            }

            /// <summary>
            /// allPermissions holds server-relative site URLs to draw, and columns holds the server
            /// names shown as grid columns. A URL with no matching Web in siteList gets no node.
            /// </summary>
            internal async Task BuildSiteNodes(List<string> columns, List<CompareSitePermissionViewModel> result, HashSet<string> allPermissions, List<Web> siteList, int siteNodeCount, SPTreeNodeInformation siteInfor, string cellString, DataGridViewCell clickedCell)
            {
                foreach (var site in allPermissions)
                {
                    TreeGridNode siteNode = null;
                    var web = siteList.FirstOrDefault(m => m.ServerRelativeUrl == site);

                    if (web == null)
                        continue;

                    // The node is created inside the dispatcher call and captured through the
                    // closure, so it is set once Invoke returns and SetValues can use it.
                    Dispatcher.CurrentDispatcher.Invoke(new Action(() =>
                    {
                        siteNode = compareSitePermissionCtrl.dbTreeView.Nodes.Add(string.Empty);
                    }));

                    // Only the first column gets a value, a one-item list describing the site; the
                    // other five columns stay empty.
                    siteNode.SetValues(new[] { new List<SPTreeNodeInformation> { new SPTreeNodeInformation() { 
                                                                                                               Web = web,
                                                                                                                ContentType=SPObjectType.SITE 
                                                                                                            } },
                        null,
                        null,
                        null,
                        null,
                        null
                    });

                    // The hash set removes duplicates, so a permission name found on several
                    // servers still yields one row under the site.
                    var allSitePermission = result.Where(m => m.ServerRelativeUrl == web.ServerRelativeUrl).Select(m => m.SitePermissionName).ToHashSet();

                    foreach (var sitePermission in allSitePermission)
                    {
                        TreeGridNode sitePermissionrow = null;

                        Dispatcher.CurrentDispatcher.Invoke(new Action(() =>
                        {
                            sitePermissionrow = siteNode.Nodes.Add(string.Empty);
                        }));

                        // The string tag marks this row as a permission row rather than a site
                        // row.
                        sitePermissionrow.Tag = "sitePermissionrow";

                        sitePermissionrow.SetValues(new[] { new List<SPTreeNodeInformation> { new SPTreeNodeInformation() {
                                                                                                                       Web = web,
                                                                                                                        ContentType=SPObjectType.SITE 
                                                                                                                    } },
                    null,
                    null,
                    null,
                    null,
                    null
                });

                        foreach (var column in columns)
                        {
                            var cell = sitePermissionrow.Cells[column] as TreeGridCell;

                            // Picks the entry for this permission, site and server; the column
                            // name is matched against ServerName.
                            CompareSitePermissionViewModel spcsModel = result.Where(m => m.SitePermissionName == sitePermission && m.ServerRelativeUrl == web.ServerRelativeUrl).FirstOrDefault(w => w.ServerName == column);

                            // When this server has no such entry, the cell gets a tag with only
                            // column and site data, is not a link, and keeps its value.
                            if (spcsModel == null)
                            {
                                cell.Tag = new TreeGridTagModel
                                {
                                    Column = column,
                                    Web = web,
                                    SiteNodeObjectType = web.NodeObjectType
                                };
                                continue;
                            }

                            cell.Value = string.Empty;

                            SPTreeNodeInformation attachment = new SPTreeNodeInformation();
                            attachment.Web = web;
                            // Only GROUP maps to GROUP; every other permission type is shown as
                            // USERS.
                            attachment.ContentType = spcsModel.SitePermissionType == SPObjectType.GROUP ? SPObjectType.GROUP : SPObjectType.USERS;
                            attachment.Permission = spcsModel;

                            // SourceData is the model itself when cellString is "SPSourceColumn";
                            // otherwise it is the model's ToTarget form.
                            cell.Tag = new TreeGridTagModel
                            {
                                Column = column,
                                IsLink = true,
                                SourceData = cellString == "SPSourceColumn" ? spcsModel : spcsModel.ToTarget(),
                                Web = web,
                                Attachment = attachment,
                                SiteNodeObjectType = web.NodeObjectType
                            };

                            // The tooltip shows the text of this entry's compare status.
                            cell.ToolTipText = CompareSitePermissionComparer.GetCompareStatus(spcsModel.CompareStatus).Text;
                        }
                    }
                }

                // Sets the grid's current cell back to the cell that was clicked, now that the
                // rows are built.
                compareSitePermissionCtrl.dbTreeView.CurrentCell = clickedCell;
            }

            #endregion
        }
        #endregion
    }
}
