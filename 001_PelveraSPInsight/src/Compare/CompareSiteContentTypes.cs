/*
 * Rebuilds the stored site content type comparison. It empties the source and target content type
 * tables, then groups the tracker's collected webs by a matching key. For each content type found
 * in a group, it writes one source row from the primary job's web and one target row for each
 * other job's web holding that content type. With DifferentAgent the key is the web's
 * ServerRelativeUrl and the content type Name; otherwise it is the web ID and content type Id.
 * Target rows carry comma-joined differences and a Same or Different flag, and the finally block
 * registers the tree node.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        partial class CompareSiteContentTypes : ITracker, IDisposable
        {
            /// <summary>
            /// Load the site contenttype data in to database.
            /// </summary>
            public async Task Load()
            {
                // Every row is added and saved through this one context, which is disposed when
                // Load returns; a failure part way leaves the rows already saved in place.
                using (SharePointContext context = new SharePointContext(m_tracker.DBConnectionString.GetConnectionString()))
                {
                    #region Clear content type data
                    // These removals are only queued; they reach the database with the first
                    // SaveChangesAsync below, or with SaveChanges in the finally block when no row
                    // is added, so each Load starts from empty tables.
                    context.SourceSiteContentTypes.RemoveRange(context.SourceSiteContentTypes);
                    context.TargetSiteContentTypes.RemoveRange(context.TargetSiteContentTypes);
                    #endregion
                    //Get the primary job id.
                    int primaryJobID = m_tracker.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault();
                    #region Get Web list
                    List<Web> web = new List<Web>();
                    // Gathers the matching key of every web from every job; the HashSet built from
                    // it drops duplicates, so each key is visited once even when several jobs hold
                    // a web with that key.
                    List<string> checkProperty = new List<string>();
                    if (m_tracker.compareDataModelWebs != null)
                    {
                        // The same agent-type test picks the key everywhere below, so keys, web
                        // lookups and content type lookups always use the same field kind in one
                        // run.
                        if (m_tracker._agentType == AgentType.DifferentAgent)
                        {
                            checkProperty.AddRange(m_tracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());
                        }
                        else
                        {
                            checkProperty.AddRange(m_tracker.compareDataModelWebs.Select(item => item.ID).ToList());
                        }
                        // Only the primary job's webs go into this list, and index below points
                        // into it. If no node is primary, primaryJobID is 0 and the list keeps
                        // only webs whose JobId is 0.
                        web.AddRange(m_tracker.compareDataModelWebs.Where(i => i.JobId == primaryJobID).ToList());
                    }
                    HashSet<string> objects = new HashSet<string>(checkProperty);
                    checkProperty = null;
                    #endregion
                    try
                    {
                        // For example, keys "/a" and "/b" from the primary job plus "/a" from a
                        // second job give the set {"/a", "/b"}: "/a" groups two webs and can
                        // produce target rows, while "/b" can produce source rows only.
                        foreach (string id in objects)
                        {
                            int index = 0;
                            if (m_tracker._agentType == AgentType.DifferentAgent)
                            {
                                // index is -1 when the primary job has no web with this key; then
                                // no source row is written and no differences are computed for any
                                // content type under this key.
                                index = web.FindIndex(m => m.ServerRelativeUrl == id);
                            }
                            else
                            {
                                index = web.FindIndex(m => m.ID == id);
                            }
                            #region Get Site List
                            // site2 holds the webs with this key from every job, in the order of
                            // compareDataModelWebs.
                            List<Web> site2 = new List<Web>();

                            if (m_tracker._agentType == AgentType.DifferentAgent)
                            {
                                site2.AddRange(m_tracker.compareDataModelWebs.Where(m => m.ServerRelativeUrl == id).ToList());
                            }
                            else
                            {
                                site2.AddRange(m_tracker.compareDataModelWebs.Where(m => m.ID == id).ToList());
                            }
                            #endregion

                            // The content type work below runs only while site is the first
                            // element of site2, and it repeats once for each node whose JobId
                            // equals that web's JobId.
                            foreach (Web site in site2)
                            {
                                foreach (SPTreeNodeInformation node in m_tracker.nodeInfoList)
                                {
                                    if (site.JobId != node.JobId)
                                    {
                                        continue;
                                    }
                                    List<string> inheritance = new List<string>();
                                    // The set is filled only when the current web has content
                                    // types. It then merges the names or Ids of every web in site2
                                    // that has a content type list, so a content type present only
                                    // in a non-primary web still gets considered.
                                    if (site.WebContentTypes != null)
                                    {
                                        foreach (Web item in site2.Where(w => w.WebContentTypes != null))
                                        {
                                            if (m_tracker._agentType == AgentType.DifferentAgent)
                                            {
                                                inheritance.AddRange(item.WebContentTypes.Select(i => i.Name).ToList());
                                            }
                                            else
                                            {
                                                inheritance.AddRange(item.WebContentTypes.Select(i => i.Id.ToString()).ToList());
                                            }
                                        }
                                    }
                                    // Duplicates across jobs collapse here, so a content type
                                    // shared by all webs in the group is processed once.
                                    HashSet<string> InheritedContentType = new HashSet<string>(inheritance);
                                    inheritance = null;


                                    //SourceSiteContentType
                                    foreach (var Name in InheritedContentType)
                                    {
                                        // Limits the work to the first web of the group, so each
                                        // content type is handled once per matching node rather
                                        // than once per web.
                                        if (site == site2[0])
                                        {
                                            #region Primary Web
                                            // A new source record is made per content type; target
                                            // rows below link to it only when its uniqueId is
                                            // nonzero.
                                            var sourceContentType = new CompareSourceSiteContentType();
                                            // Starts as an empty SiteContentType and becomes the
                                            // primary web's matching content type, or null when
                                            // none matches; target comparisons later use whatever
                                            // value it holds at that point.
                                            SiteContentType digginInInheritance = new SiteContentType();
                                            #region Child Web
                                            // OrderBy on a bool puts false first, so the primary
                                            // job's web is visited before the rest and
                                            // digginInInheritance is set before any comparison
                                            // uses it. For example, webs from jobs 1, 2 (primary)
                                            // and 3 come out as 2, 1, 3, since OrderBy keeps the
                                            // existing order of equal keys.
                                            foreach (Web child in site2.OrderBy(w => w.JobId != primaryJobID))
                                            {
                                                #region Service
                                                foreach (SPTreeNodeInformation info in m_tracker.nodeInfoList)
                                                {
                                                    if (child.JobId != info.JobId)
                                                    {
                                                        continue;
                                                    }
                                                    // A source row comes only from the primary node, and
                                                    // only when the primary job has a web with this key.
                                                    if (info.IsPrimary == true && !index.Equals(-1))
                                                    {
                                                        #region  
                                                        int getId = 0;
                                                        if (m_tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            digginInInheritance = web[index].WebContentTypes?.Where(item => item.Name == Name).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            digginInInheritance = web[index].WebContentTypes?.Where(item => item.Id.ToString() == Name).FirstOrDefault();
                                                        }

                                                        if (m_tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // The ?? fallback makes getId -1 both when the
                                                            // content type is absent and when the web has no
                                                            // content type list; only a found content type leads
                                                            // to a source row.
                                                            getId = web[index].WebContentTypes?.FindIndex(m => m.Name == Name) ?? -1;
                                                        }
                                                        else
                                                        {
                                                            getId = web[index].WebContentTypes?.FindIndex(m => m.Id.ToString() == Name) ?? -1;
                                                        }
                                                        if (!getId.Equals(-1))
                                                        {
                                                            // The site fields are read from the content type's
                                                            // own Web reference.
                                                            sourceContentType.Url = digginInInheritance.Web.Url;
                                                            sourceContentType.SiteId = digginInInheritance.Web.ID;
                                                            sourceContentType.ServerRelativeUrl = digginInInheritance.Web.ServerRelativeUrl;
                                                            sourceContentType.SiteUniqueId = digginInInheritance.Web.uniqueId;
                                                            sourceContentType.jobId = digginInInheritance.Web.JobId;
                                                            sourceContentType.SiteContentTypeId = digginInInheritance.Id;
                                                            sourceContentType.SiteContentTypeUniqueId = digginInInheritance.uniqueId;
                                                            sourceContentType.SiteContentTypeName = digginInInheritance.Name;

                                                            context.SourceSiteContentTypes.Add(sourceContentType);
                                                            // Each row is saved as soon as it is added; the
                                                            // first save also commits the table clears queued at
                                                            // the top.
                                                            await context.SaveChangesAsync();
                                                        }
                                                        #endregion
                                                    }
                                                    #region Target data save
                                                    // A fresh ComparisonDetails is made for each child
                                                    // and node, so differences never carry over from a
                                                    // previously visited job.
                                                    ComparisonDetails Comparison = new ComparisonDetails();
                                                    Comparison.Type = SPTreeNodeType.SiteContentTypes;
                                                    var cstsr = new CompareTargetSiteContentType();

                                                    SiteContentType childsite = new SiteContentType();
                                                    // For non-primary nodes, childsite becomes the
                                                    // child's content type with the same name or Id, or
                                                    // null when the child lacks it or has no list.
                                                    if (!info.IsPrimary)
                                                    {
                                                        if (m_tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            childsite = child.WebContentTypes?.Where(item => item.Name == Name).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            childsite = child.WebContentTypes?.Where(item => item.Id.ToString() == Name).FirstOrDefault();
                                                        }
                                                        if (m_tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            child.WebContentTypes?.FindIndex(m => m.Name == Name);
                                                        }
                                                        else
                                                        {
                                                            child.WebContentTypes?.FindIndex(m => m.Id.ToString() == Name);
                                                        }
                                                        // Differences are computed only when the primary job
                                                        // has a web with this key and that web had a
                                                        // matching content type. Otherwise differences stay
                                                        // null, and the target row gets neither Difference
                                                        // nor Flag.
                                                        if (!index.Equals(-1) && digginInInheritance != null)
                                                        {
                                                            ContentTypeViewModel primaryWeb = new ContentTypeViewModel(digginInInheritance);
                                                            ContentTypeViewModel childsiteview = new ContentTypeViewModel(childsite);
                                                            Comparison.differences = primaryWeb.GetDifference(childsiteview);
                                                        }

                                                    }
                                                    #region Save CompareTargetSiteContentType
                                                    // A target row is written only for a non-primary job
                                                    // whose web has this content type; a content type
                                                    // missing from a child web produces no row for that
                                                    // job.
                                                    if (!info.IsPrimary && childsite != null)
                                                    {
                                                        cstsr.Url = childsite.Web.Url;
                                                        cstsr.SiteId = childsite.Web.ID;
                                                        cstsr.ServerRelativeUrl = childsite.Web.ServerRelativeUrl;
                                                        cstsr.SiteUniqueId = childsite.Web.uniqueId;
                                                        cstsr.jobId = childsite.Web.JobId;
                                                        cstsr.SiteContentTypeId = childsite.Id;
                                                        cstsr.SiteContentTypeUniqueId = childsite.uniqueId;
                                                        cstsr.SiteContentTypeName = childsite.Name;
                                                        // The ComparisonDetails takes the child web's
                                                        // uniqueId and JobId, although only cstsr is added
                                                        // to the context below.
                                                        Comparison.UniqueId = childsite.Web.uniqueId;
                                                        Comparison.JobId = childsite.Web.JobId;

                                                        // The target is linked to the source record only
                                                        // when that record's uniqueId is nonzero; otherwise
                                                        // SourceSiteContentType stays unset.
                                                        if (sourceContentType.uniqueId != 0)
                                                        {
                                                            cstsr.SourceSiteContentType = sourceContentType;
                                                        }
                                                        // Joins the differences with commas and then trims
                                                        // the trailing comma. For example, ["Name", "Group"]
                                                        // becomes "Name,Group," and then "Name,Group". An
                                                        // empty or null list leaves diff empty, so
                                                        // Difference is not set.
                                                        string diff = "";
                                                        if (Comparison.differences != null)
                                                        {
                                                            foreach (string i in Comparison.differences)
                                                            {
                                                                diff = diff + i + ",";
                                                            }
                                                        }
                                                        if (diff != "")
                                                        {
                                                            string deff = diff.Substring(0, diff.Length - 1);
                                                            cstsr.Difference = deff;
                                                        }
                                                        // An empty list gives "Same" and a non-empty list
                                                        // gives "Different"; a null list leaves Flag unset.
                                                        if (Comparison.differences != null)
                                                        {
                                                            if (Comparison.differences.Count > 0)
                                                            {
                                                                cstsr.Flag = "Different";
                                                            }
                                                            else
                                                            {
                                                                cstsr.Flag = "Same";
                                                            }
                                                        }
                                                        context.TargetSiteContentTypes.Add(cstsr);
                                                        // Like the source rows, each target row is saved
                                                        // immediately, one database round trip per row.
                                                        await context.SaveChangesAsync();
                                                    }
                                                    #endregion
                                                    #endregion
                                                }
                                                #endregion
                                            }
                                            #endregion
                                            #endregion

                                        }
                                    }
                                }
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception skips the remaining keys and content types, while rows
                        // already saved stay in the tables; the error is logged under "TrackBase"
                        // and "Load(Web)".
                        Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "Load(Web)", ex);
                    }
                    finally
                    {
                        // Runs after both success and a caught exception, and commits whatever is
                        // still pending, such as the table clears when no row was ever added.
                        context.SaveChanges();
                        #region Tree View
                        // Adds the site content types entry to dictionarynodes with the text "Site
                        // content types", whether or not loading succeeded.
                        m_tracker.dictionarynodes.Add(SPTreeNodeType.SiteContentTypes, "Site content types");
                        #endregion
                    }
                }
            }
        }
    }
}
