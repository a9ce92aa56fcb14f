/*
 * Refreshes the change marker on one comparison tree node, so that its title ends in an asterisk
 * when the stored comparison results for the node's category hold at least one row flagged
 * "Different", and has no asterisk otherwise. LoadTreeView first strips every asterisk from the
 * current title. It then opens its own SharePointContext from ConnectionManager's connection
 * string, picks one Target* collection by the node's TreeViewItemType, and counts the rows in it
 * whose Flag is "Different". The only state it changes is compareNode.Title, so the same node can
 * be refreshed again after new results are stored without stacking markers. Any exception is
 * written to the error log instead of reaching the caller.
 */
using System;
using System.Linq;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using System.ServiceModel;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        //Load Tree View
        public void LoadTreeView(TreeViewItemData compareNode)
        {
            // The whole body sits in one try block, so a null node, a null title, a failed
            // connection or a failed query all end in the log entry at the bottom. In those cases
            // compareNode.Title keeps its old value, because every assignment to it comes after
            // the query.
            try
            {
                // Works on a local copy of the title, so the marker can be stripped and re-added
                // without touching the node until the count is known. A null compareNode or a null
                // Title throws here or on the next line and goes to the catch.
                string strTitle = compareNode.Title;
                if (strTitle.Contains("*"))
                {
                    // Replace removes every asterisk, not only a trailing one, so "Site*Lists*"
                    // becomes "SiteLists". Stripping first keeps the marker single: "Lists*" with
                    // changes becomes "Lists" and then "Lists*" again, never "Lists**".
                    strTitle = (strTitle.Replace("*", ""));
                }
                // A new context is created on each call. The using block disposes it when the
                // switch ends or when an exception leaves the block, and that disposal happens
                // before the catch block runs, so nothing from the context outlives the call.
                using (SharePointContext _dbContext = new SharePointContext(ConnectionManager.GetConnectionString()))
                {
                    // Each case reads exactly one Target* collection for the node's category. Node
                    // types without a case leave the switch with no assignment, so such a node
                    // keeps its original title, including any asterisk it already had.
                    switch (compareNode.TreeViewItemType)
                    {
                        // A WebApplication node is marked from the TargetSites collection. The
                        // mapping from node type to collection is fixed per case, so it must be
                        // kept in step with SPTreeNodeType when node types are added or renamed.
                        case SPTreeNodeType.WebApplication:
                            // Only rows whose Flag equals the literal "Different" count, so rows
                            // with any other flag value or a null flag are ignored. Every matching
                            // row is loaded into a list, and only the list's Count is used after
                            // that.
                            var objComparetargetSite = _dbContext.TargetSites.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            // Count.Equals(0) is the zero test. With 0 matching rows the else
                            // branch runs, and with 1 or more the title gets the marker. For
                            // example, 3 differing sites and the title "Sites*" give "Sites*",
                            // while 0 differing sites give "Sites".
                            if (!objComparetargetSite.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                // The asterisk is appended to the already stripped title, so the
                                // node shows exactly one marker whenever at least one difference
                                // exists.
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                // With no differences the stripped title is written back. This
                                // also clears a marker left by an earlier call once those
                                // differences have gone.
                                compareNode.Title = strTitle;
                            }
                            break;

                        // WebApplications is marked from TargetSiteCollection rather than
                        // TargetSites, so the two web application nodes are independent: the
                        // plural node may show a marker while the singular one does not, and the
                        // reverse.
                        case SPTreeNodeType.WebApplications:
                            var objComparetargetSiteCollection = _dbContext.TargetSiteCollection.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSiteCollection.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;

                        // Features, SiteColumns, Groups, SiteContentTypes, SiteTemplates,
                        // ListTemplates, SitePermissions, WebParts and PermissionLevels all follow
                        // the same pattern, each against the site-level collection named in its
                        // query.
                        case SPTreeNodeType.Features:
                            var objComparetargetSiteFeature = _dbContext.TargetSiteFeatures.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSiteFeature.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;

                        // SiteColumns reads TargetSiteColumns. The separate Columns case further
                        // down reads TargetListColumns, so the two node types are marked
                        // independently.
                        case SPTreeNodeType.SiteColumns:
                            var objComparetargetSiteColumn = _dbContext.TargetSiteColumns.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSiteColumn.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // Groups reads TargetSiteGroups only. Its marker does not depend on the
                        // permission collections checked by the SitePermissions and
                        // PermissionLevels cases.
                        case SPTreeNodeType.Groups:
                            var objComparetargetGroup = _dbContext.TargetSiteGroups.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetGroup.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.SiteContentTypes:
                            var objComparetargetSiteContentType = _dbContext.TargetSiteContentTypes.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSiteContentType.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.SiteTemplates:
                            var objComparetargetSiteTemplate = _dbContext.TargetSiteTemplates.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSiteTemplate.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.ListTemplates:
                            var objComparetargetListTemplate = _dbContext.TargetSiteListTemplates.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListTemplate.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.SitePermissions:
                            var objComparetargetSitePermission = _dbContext.TargetSitePermissions.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetSitePermission.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // WebParts reads TargetSiteWebParts, while ListWebParts at the end reads
                        // TargetListWebParts, so a difference in one never marks the other.
                        case SPTreeNodeType.WebParts:
                            var objComparetargetWebparts = _dbContext.TargetSiteWebParts.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetWebparts.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.PermissionLevels:
                            var objComparetargetpermissionlevels = _dbContext.TargetSitePermissionLevels.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetpermissionlevels.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // From here on the cases read list-level collections. Each query filters
                        // only on Flag and not on a particular list, so a differing row for any
                        // list marks the node.
                        case SPTreeNodeType.Lists:
                            var objComparetargetList = _dbContext.TargetLists.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetList.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.ListContentTypes:
                            var objComparetargetListContentType = _dbContext.TargetListContentTypes.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListContentType.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // The collection is named TargetListEventRecievers on the context, and
                        // that name has to be used as it stands.
                        case SPTreeNodeType.ListEventReceivers:
                            var objComparetargetListEventRecievers = _dbContext.TargetListEventRecievers.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListEventRecievers.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // Columns is the list-level counterpart of SiteColumns and reads
                        // TargetListColumns.
                        case SPTreeNodeType.Columns:
                            var objComparetargetListColumn = _dbContext.TargetListColumns.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListColumn.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.Forms:
                            var objComparetargetListForms = _dbContext.TargetListForms.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListForms.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.UserCustomActions:
                            var objComparetargetUserCustomActions = _dbContext.TargetListUserCustomActions.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetUserCustomActions.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.Views:
                            var objComparetargetViews = _dbContext.TargetListViews.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetViews.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // WorkFlowAssociations reads TargetListWorkflowAssociations. Only
                        // list-level associations are checked here.
                        case SPTreeNodeType.WorkFlowAssociations:
                            var objComparetargetWorkFlowAssociation = _dbContext.TargetListWorkflowAssociations.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetWorkFlowAssociation.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;

                        // ListPermissions is separate from SitePermissions and reads
                        // TargetListPermissions only.
                        case SPTreeNodeType.ListPermissions:
                            var objComparetargetListPermissions = _dbContext.TargetListPermissions.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListPermissions.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        // ContentMetaData reads TargetListContentMetadatas, which is separate from
                        // the TargetListContentTypes collection used by the ListContentTypes case
                        // above.
                        case SPTreeNodeType.ContentMetaData:
                            var objComparetargetListContentMetadatas = _dbContext.TargetListContentMetadatas.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListContentMetadatas.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            break;
                        case SPTreeNodeType.ListWebParts:
                            var objComparetargetListWebParts = _dbContext.TargetListWebParts.Where(m => m.Flag == "Different").AsEnumerable().ToList();
                            if (!objComparetargetListWebParts.Count.Equals(0))
                            {
                                if (strTitle.Contains("*"))
                                {
                                    strTitle.Replace("*", "");
                                }
                                compareNode.Title = strTitle + "*";
                            }
                            else
                            {
                                compareNode.Title = strTitle;
                            }
                            // This is the last case. A new node type needs its own case with its
                            // own collection, or this method will not update that node's title.
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged under the "TrackerManager" and "LoadTreeView(Web)" labels for
                // every node type. The method then returns normally, so a caller cannot tell from
                // the return whether the title was refreshed.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackerManager", "LoadTreeView(Web)", ex);
            }
        }
    }
}
