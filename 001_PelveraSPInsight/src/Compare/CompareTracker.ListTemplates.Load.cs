/*
 * Rebuilds the stored list-template comparison for every compared site. The source and target
 * list-template tables are cleared first. Compared webs are then grouped by a site key: the
 * server-relative URL when agents differ, otherwise the web ID. For each template name found in a
 * site group, the primary job's template becomes a source row, and every other job's template with
 * that name becomes a target row carrying its differences from the primary's. Rows are saved
 * through one SharePointContext as they are built, and errors are logged rather than rethrown. A
 * finally block saves any pending changes and registers the List Templates node whether or not
 * loading succeeded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Pelvera.DockitSPMgr.Core;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls.Advanced;
using System.ServiceModel;

//ViewModels
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.ViewModels;

//DataModels
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;

//Logs
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        #region List Template
        internal partial class ListTemplateTracker : ITracker, IDisposable
        {

            /// <summary>
            /// Reads parentFrm's nodeInfoList, compareDataModelWebs and _agentType, and writes
            /// every row through a context that lives only for this call.
            /// </summary>
            public async Task Load(Web web)
            {
                // The context is disposed when the using block ends, which is after the finally
                // block's SaveChanges has run.
                using (SharePointContext context = new SharePointContext(parentFrm.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        // These deletions are only staged. The first SaveChangesAsync commits
                        // them, or the SaveChanges in finally does if no row is ever added, so a
                        // run that finds no templates still leaves both tables empty.
                        context.SourceSiteListTemplates.RemoveRange(context.SourceSiteListTemplates);
                        context.TargetSiteListTemplates.RemoveRange(context.TargetSiteListTemplates);
                        {
                            // FirstOrDefault yields 0 when no node is marked primary, and spWeb is
                            // then filled only with webs whose JobId is 0.
                            int primaryJobID = parentFrm.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                            List<Web> spWeb = new List<Web>();

                            List<string> siteServerRelativeUrls = new List<string>();
                            // Bind all the servers relative url of secondary sites
                            if (parentFrm.compareDataModelWebs != null)
                            {
                                // The key chosen here must match the one used at the FindIndex and
                                // group-building steps below, or index and the site group would
                                // refer to different webs.
                                if (parentFrm._agentType == AgentType.DifferentAgent)
                                {
                                    siteServerRelativeUrls.AddRange(parentFrm.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                                }
                                else
                                {
                                    siteServerRelativeUrls.AddRange(parentFrm.compareDataModelWebs.Select(item => item.ID).ToList());
                                }

                                // spWeb keeps only the primary job's webs, so index values found
                                // below are positions in this list, not in compareDataModelWebs.
                                spWeb.AddRange(parentFrm.compareDataModelWebs.Where(item => item.JobId == primaryJobID));
                            }
                            // Find the distinct site name and server relative url
                            HashSet<string> sites = new HashSet<string>(siteServerRelativeUrls);
                            siteServerRelativeUrls = null;
                            // loop the sites and find whether it's having site templates of primary's.
                            foreach (var site in sites)
                            {
                                // index stays -1 when the primary job has no web with this site
                                // key, and every read of spWeb[index] below is guarded against
                                // that.
                                int index = 0;
                                if (parentFrm._agentType == AgentType.DifferentAgent)
                                {
                                    index = spWeb.FindIndex(m => m.ServerRelativeUrl == site);
                                }
                                else
                                {
                                    index = spWeb.FindIndex(m => m.ID == site);
                                }
                                // get all the secondary site template details
                                List<Web> secondarySiteTempatedetails = new List<Web>();
                                // The group holds every web with this key across all jobs, the
                                // primary's web included, so the primary's template can be
                                // compared with each other job's template of the same site.
                                if (parentFrm._agentType == AgentType.DifferentAgent)
                                {
                                    secondarySiteTempatedetails.AddRange(parentFrm.compareDataModelWebs.Where(item => item.ServerRelativeUrl == site).ToList());
                                }
                                else
                                {
                                    secondarySiteTempatedetails.AddRange(parentFrm.compareDataModelWebs.Where(item => item.ID == site).ToList());
                                }

                                foreach (Web itemWeb in secondarySiteTempatedetails)
                                {
                                    // A web produces rows only if its JobId matches a node in
                                    // nodeInfoList.
                                    foreach (var sessioninfo in parentFrm.nodeInfoList)
                                    {
                                        if (itemWeb.JobId == sessioninfo.JobId)
                                        {
                                            List<string> differentListTemplate = new List<string>();
                                            // Nodes of the site with a null ListTemplate add no
                                            // names.
                                            if (itemWeb.ListTemplate != null)
                                            {
                                                // Names come from every web in the group, not only
                                                // itemWeb. For example, if the primary has templates
                                                // A and B and a secondary has B and C, the names are
                                                // A, B and C. A gets only a source row, B gets a
                                                // source row and a compared target row, and C gets a
                                                // target row with no differences and no flag,
                                                // because the primary lacks it.
                                                foreach (Web item in secondarySiteTempatedetails.Where(w => w.ListTemplate != null))
                                                {
                                                    differentListTemplate.AddRange(item.ListTemplate.Select(item1 => item1.Name).ToList());
                                                }
                                            }
                                            // The HashSet removes names shared by several webs, so
                                            // each template name is handled once per pass.
                                            HashSet<string> listTemplaterows = new HashSet<string>(differentListTemplate);
                                            differentListTemplate = null;
                                            foreach (var listTemplate in listTemplaterows)
                                            {
                                                // first row will be selected and it will be the source
                                                if ((object)itemWeb == (object)secondarySiteTempatedetails[0])
                                                {
                                                    // Only the group's first web, matched by reference,
                                                    // builds rows. Later webs in the group repeat the
                                                    // name collection but add nothing. Both the source
                                                    // row and listTemplate1 are reset for each template
                                                    // name.
                                                    CompareSourceListTemplate listTemplateSourceRow = new CompareSourceListTemplate();
                                                    AllListTemplate listTemplate1 = new AllListTemplate();
                                                    // OrderByDescending on a bool puts the primary job's
                                                    // web first, because true sorts above false. This
                                                    // order is required so that listTemplate1 holds the
                                                    // primary's template before any non-primary web is
                                                    // compared.
                                                    foreach (Web templateWeb in secondarySiteTempatedetails.OrderByDescending(w => w.JobId == primaryJobID))
                                                    {
                                                        foreach (var templateSessionInfo in parentFrm.nodeInfoList)
                                                        {
                                                            if (templateSessionInfo.JobId == templateWeb.JobId)
                                                            {
                                                                // Save the Template into different source structure
                                                                if (templateSessionInfo.IsPrimary)
                                                                {
                                                                    if (!index.Equals(-1))
                                                                    {
                                                                        int rowIndex = 0;
                                                                        // listTemplate1 becomes null if the primary web has
                                                                        // no template with this name or its ListTemplate is
                                                                        // null. The null-coalesced FindIndex then gives -1,
                                                                        // and no source row is written.
                                                                        listTemplate1 = spWeb[index].ListTemplate?.Where(item => item.Name == listTemplate).FirstOrDefault();
                                                                        rowIndex = spWeb[index].ListTemplate?.FindIndex(m => m.Name == listTemplate) ?? -1;
                                                                        if (!rowIndex.Equals(-1))
                                                                        {
                                                                            listTemplateSourceRow.Url = listTemplate1.Web.Url;
                                                                            listTemplateSourceRow.SiteId = listTemplate1.Web.ID;
                                                                            listTemplateSourceRow.ServerRelativeUrl = listTemplate1.Web.ServerRelativeUrl;
                                                                            listTemplateSourceRow.SiteUniqueId = listTemplate1.Web.uniqueId;
                                                                            listTemplateSourceRow.jobId = listTemplate1.Web.JobId;
                                                                            listTemplateSourceRow.ListTemplateUniqueId = listTemplate1.uniqueId;
                                                                            listTemplateSourceRow.ListTemplateName = listTemplate1.Name;
                                                                            context.SourceSiteListTemplates.Add(listTemplateSourceRow);
                                                                            // Each source row is committed as soon as it is
                                                                            // built, so rows saved before a later failure remain
                                                                            // in the table.
                                                                            await context.SaveChangesAsync();
                                                                        }
                                                                    }
                                                                }

                                                                // Compare the Template and save it to different target
                                                                ComparisonDetails comparisonDetails = new ComparisonDetails();
                                                                // A fresh ComparisonDetails is made for each visited
                                                                // web, so differences from one job never carry over
                                                                // to the next.
                                                                comparisonDetails.Type = SPTreeNodeType.ListTemplates;
                                                                CompareTargetListTemplate listTemplateTargetRow = new CompareTargetListTemplate();
                                                                AllListTemplate listTemplate2 = new AllListTemplate();

                                                                // Every non-primary job is compared with the
                                                                // reference template loaded from spWeb.
                                                                // listTemplate1 is set first, as the primary node is
                                                                // visited before the other nodes.
                                                                if (!templateSessionInfo.IsPrimary)
                                                                {
                                                                    // listTemplate2 is null when this job's web lacks
                                                                    // the name, and in that case no target row is
                                                                    // written.
                                                                    listTemplate2 = templateWeb.ListTemplate?.Where(item => item.Name == listTemplate).FirstOrDefault();
                                                                    // listTemplate1 already holds the primary's template
                                                                    // here, as the primary node is visited first.
                                                                    if (!index.Equals(-1) && listTemplate1 != null)
                                                                    {
                                                                        AllListTemplateViewModel v1 = new AllListTemplateViewModel(listTemplate1);
                                                                        AllListTemplateViewModel v2 = new AllListTemplateViewModel(listTemplate2);
                                                                        // The difference list is built from the primary's
                                                                        // view model against this job's. It stays null when
                                                                        // the comparison is skipped, for example when the
                                                                        // primary lacks the template.
                                                                        comparisonDetails.differences = v1.GetDifference(v2);
                                                                    }
                                                                    if (listTemplate2 != null)
                                                                    {
                                                                        listTemplateTargetRow.Url = listTemplate2.Web.Url;
                                                                        listTemplateTargetRow.SiteId = listTemplate2.Web.ID;
                                                                        listTemplateTargetRow.ServerRelativeUrl = listTemplate2.Web.ServerRelativeUrl;
                                                                        listTemplateTargetRow.SiteUniqueId = listTemplate2.Web.uniqueId;
                                                                        listTemplateTargetRow.jobId = listTemplate2.Web.JobId;
                                                                        listTemplateTargetRow.ListTemplateUniqueId = listTemplate2.uniqueId;
                                                                        listTemplateTargetRow.ListTemplateName = listTemplate2.Name;

                                                                        // Records which site and job this target row
                                                                        // describes.
                                                                        comparisonDetails.UniqueId = listTemplate2.Web.uniqueId;
                                                                        comparisonDetails.JobId = listTemplate2.Web.JobId;
                                                                        // The target row is linked to the source row only
                                                                        // when the source row's uniqueId is non-zero.
                                                                        if (listTemplateSourceRow.uniqueId != 0)
                                                                        {
                                                                            listTemplateTargetRow.SourceListTemplate = listTemplateSourceRow;
                                                                        }
                                                                        // Differences are joined with trailing commas and
                                                                        // the last comma is cut off. For example, a list of
                                                                        // Title and Hidden gives "Title,Hidden," and then
                                                                        // "Title,Hidden". An empty or null list leaves
                                                                        // Difference unset.
                                                                        string difference = "";
                                                                        if (comparisonDetails.differences != null)
                                                                        {
                                                                            foreach (string diff in comparisonDetails.differences)
                                                                            {
                                                                                difference += diff + ",";
                                                                            }
                                                                        }
                                                                        if (difference != "")
                                                                        {
                                                                            string removeLastcomma = difference.Substring(0, difference.Length - 1);
                                                                            listTemplateTargetRow.Difference = removeLastcomma;
                                                                        }
                                                                        // Flag has three outcomes: "Different" when any
                                                                        // difference was found, "Same" for an empty list,
                                                                        // and unset when no comparison ran.
                                                                        if (comparisonDetails.differences != null)
                                                                        {
                                                                            if (comparisonDetails.differences.Count > 0)
                                                                            {
                                                                                listTemplateTargetRow.Flag = "Different";
                                                                            }
                                                                            else
                                                                            {
                                                                                listTemplateTargetRow.Flag = "Same";
                                                                            }
                                                                        }
                                                                        context.TargetSiteListTemplates.Add(listTemplateTargetRow);
                                                                        // Each target row is committed immediately, in the
                                                                        // order the webs were visited.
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
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // The failure is logged and swallowed. Rows already committed by
                        // SaveChangesAsync stay saved, and the finally block still runs.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                    finally
                    {
                        // Commits whatever is still pending, such as the staged deletions when
                        // nothing was added, or a row that was added but not saved before an
                        // exception.
                        context.SaveChanges();
                        // Registers the List Templates node even after a failure, so the node
                        // appears whether or not loading succeeded.
                        parentFrm.dictionarynodes.Add(SPTreeNodeType.ListTemplates, "List Templates");
                    }
                }
            }
        }
        #endregion
    }
}
