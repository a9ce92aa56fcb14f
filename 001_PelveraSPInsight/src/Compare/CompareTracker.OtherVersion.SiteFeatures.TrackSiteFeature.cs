/*
 * Rebuilds the stored site-feature comparison: it empties the source and target feature tables,
 * then walks the compare data model's webs grouped by a key and writes one source row per feature
 * from the primary job's copy and one target row per feature from each other job's copy. Each
 * target row carries a comma-joined list of differences and a Same/Different flag. Webs and
 * features are matched by server-relative URL and display name when the agent type is
 * DifferentAgent, and by ID otherwise. The tracker supplies the connection string, the webs, the
 * node list that marks the primary job, and the category dictionary updated at the end. Each row
 * is saved as soon as it is built, and exceptions are logged rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.XPath;
using Microsoft.VisualBasic;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.UserControls.Advanced;
using Pelvera.Windows.Application.Logging;

using System.ServiceModel;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteFeatureTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Expects the tracker's connection string, webs, node list and agent type to be set
            /// before the call. Every save is awaited in turn on the one context, so rows reach the
            /// database in the order they are built.
            /// </summary>
            public async Task TrackSiteFeature()
            {
                // One context serves every read and write below and is disposed when the method
                // ends, after the finally block has saved.
                using (SharePointContext context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                {
                    try
                    {
                        #region ServertoserverComparison

                        // RemoveRange only marks the existing rows for deletion. The deletes reach
                        // the database with the first SaveChangesAsync, or with the SaveChanges in
                        // the finally block, so both tables are emptied even when no new row is
                        // written.
                        context.SourceSiteFeatures.RemoveRange(context.SourceSiteFeatures);
                        context.TargetSiteFeatures.RemoveRange(context.TargetSiteFeatures);
                        // FirstOrDefault yields the default JobId when no node is marked primary.
                        // That value is then used below to sort the copies, where it normally
                        // matches no job.
                        var newprimary1 = new { primaryJobID = tracker.nodeInfoList.Where(m => m.IsPrimary == true).Select(m => m.JobId).FirstOrDefault() };
                        List<Web> sourceWebs = new List<Web>();
                        List<string> sourceWebs1 = new List<string>();
                        // With no webs, both lists stay empty and the loop below never runs. Only
                        // the clearing of the tables and the final save take effect.
                        if (tracker.compareDataModelWebs != null)
                        {
                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                sourceWebs1.AddRange(tracker.compareDataModelWebs.Select(item => item.ServerRelativeUrl).ToList());

                            }
                            else
                            {
                                sourceWebs1.AddRange(tracker.compareDataModelWebs.Select(item => item.ID).ToList());
                            }
                            // sourceWebs keeps the webs of every job, not only the primary one, as
                            // long as their feature list is non-null.
                            sourceWebs.AddRange(tracker.compareDataModelWebs.Where(item => item.WebFeatures != null));
                        }
                        // The set removes duplicate keys, so a web present in several jobs is
                        // handled once. For example, two jobs that each hold "/sites/a" give the
                        // single key "/sites/a".
                        HashSet<string> hashSet = new HashSet<string>(sourceWebs1);
                        sourceWebs1 = null;
                        foreach (String id in hashSet)
                        {
                            List<Web> targetWebs = new List<Web>();
                            int j = 0;
                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                // j indexes sourceWebs, which is filtered, and not compareDataModelWebs. FindIndex
                                // returns the first match, which may belong to any job and not
                                // only the primary one. -1 means no web with features exists for
                                // this key.
                                j = sourceWebs.FindIndex(m => m.ServerRelativeUrl == id);
                            }
                            else
                            {
                                j = sourceWebs.FindIndex(m => m.ID == id);
                            }

                            if (tracker._agentType == AgentType.DifferentAgent)
                            {
                                // targetWebs collects every copy of this key across all jobs,
                                // including copies whose WebFeatures is null, in the order of
                                // compareDataModelWebs.
                                targetWebs.AddRange(tracker.compareDataModelWebs.Where(item => item.ServerRelativeUrl == id).ToList());
                            }
                            else
                            {
                                targetWebs.AddRange(tracker.compareDataModelWebs.Where(item => item.ID == id).ToList());
                            }

                            // The outer loops visit every copy, but the check on targetWebs[0]
                            // further down lets only the first copy do any work. The inner loops
                            // then walk all the copies themselves.
                            foreach (Web web in targetWebs)
                            {
                                foreach (SPTreeNodeInformation webInformation in tracker.nodeInfoList)
                                {
                                    if (web.JobId != webInformation.JobId)
                                        continue;

                                    List<string> sourceWebFeatures = new List<string>();
                                    // Feature keys are gathered only when the current copy has
                                    // features. If the first copy's WebFeatures is null, no keys
                                    // are gathered and nothing is written for this web key.
                                    if (web.WebFeatures != null)
                                    {
                                        // The feature keys are gathered from all copies and not
                                        // just this web, so a feature present only on a target is
                                        // still visited. Its source lookup then yields null. Copies
                                        // whose WebFeatures is null add no keys.
                                        foreach (Web web1 in targetWebs.Where(w => w.WebFeatures != null))
                                        {
                                            if (tracker._agentType == AgentType.DifferentAgent)
                                            {
                                                sourceWebFeatures.AddRange(web1.WebFeatures.Select(item => item.DisplayName).ToList());

                                            }
                                            else
                                            {
                                                sourceWebFeatures.AddRange(web1.WebFeatures.Select(item => item.Id.ToString()).ToList());

                                            }
                                        }
                                    }
                                    // Duplicate feature keys collapse here, so a feature found in
                                    // three copies is compared once and not three times.
                                    HashSet<string> sourceWebFeatureEntries = new HashSet<string>(sourceWebFeatures);
                                    sourceWebFeatures = null;
                                    foreach (String siteFeature in sourceWebFeatureEntries)
                                    {
                                        if (web != targetWebs[0])
                                            continue;

                                        // One source entry is built per feature and is shared by
                                        // every target row written for that feature.
                                        var sourceSiteFeatureEntry = new CompareSourceSiteFeature();
                                        // siteFeature1 starts as a blank SiteFeature. It is
                                        // replaced only when the primary copy is visited with j
                                        // not equal to -1, and the lookup may then leave it null.
                                        SiteFeature siteFeature1 = new SiteFeature();
                                        // OrderBy on a bool puts false before true, so the primary
                                        // job's copy comes first. The sort is stable, so the other
                                        // copies keep their order. Example: copies from jobs B, P
                                        // and C, with P primary, are visited as P, B, C.
                                        foreach (Web targetWeb in targetWebs.OrderBy(w => w.JobId != newprimary1.primaryJobID))
                                        {
                                            foreach (SPTreeNodeInformation information in tracker.nodeInfoList)
                                            {
                                                if (information.JobId == targetWeb.JobId)
                                                {

                                                    // The source row is written only when the primary
                                                    // job's web is found in sourceWebs. siteFeature1 is
                                                    // set here and reused for every non-primary target,
                                                    // as the primary's copy is visited first.
                                                    if (information.IsPrimary && !j.Equals(-1))
                                                    {
                                                        int i = 0;
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // FirstOrDefault leaves siteFeature1 null when the
                                                            // feature is absent from sourceWebs[j].
                                                            siteFeature1 = sourceWebs[j].WebFeatures.Where(item => item.DisplayName == siteFeature).FirstOrDefault();

                                                        }
                                                        else
                                                        {
                                                            siteFeature1 = sourceWebs[j].WebFeatures.Where(item => item.Id.ToString() == siteFeature).FirstOrDefault();
                                                        }

                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // A feature that exists only on a target gives -1
                                                            // here, and no source row is written for it.
                                                            i = sourceWebs[j].WebFeatures.FindIndex
                                                            (
                                                               (item) => item.DisplayName == siteFeature
                                                            );
                                                        }
                                                        else
                                                        {
                                                            i = sourceWebs[j].WebFeatures.FindIndex
                                                            (
                                                               (item) => item.Id.ToString() == siteFeature
                                                            );
                                                        }

                                                        // The source row's site fields come from the
                                                        // feature's parent Web, not from targetWeb.
                                                        if (!i.Equals(-1))
                                                        {
                                                            sourceSiteFeatureEntry.Url = siteFeature1.Web.Url;
                                                            sourceSiteFeatureEntry.SiteId = siteFeature1.Web.ID;
                                                            sourceSiteFeatureEntry.ServerRelativeUrl = siteFeature1.Web.ServerRelativeUrl;
                                                            sourceSiteFeatureEntry.SiteUniqueId = siteFeature1.Web.uniqueId;
                                                            sourceSiteFeatureEntry.jobId = siteFeature1.Web.JobId;
                                                            sourceSiteFeatureEntry.SiteFeatureId = siteFeature1.Id.ToString();
                                                            sourceSiteFeatureEntry.SiteFeatureUniqueId = siteFeature1.uniqueId;
                                                            sourceSiteFeatureEntry.SiteFeatureName = siteFeature1.Name;
                                                            context.SourceSiteFeatures.Add(sourceSiteFeatureEntry);
                                                            // Each row is saved on its own, so rows written
                                                            // before a later exception stay in the database.
                                                            await context.SaveChangesAsync();
                                                        }
                                                    }
                                                    // A fresh ComparisonDetails is created for each
                                                    // visit and serves to carry this target's list of
                                                    // differences.
                                                    var source = new Pelvera.SPInsight.Core.Models.ComparisonDetails { Type = SPTreeNodeType.SiteFeatures };
                                                    var sourceSiteFeatureViewModel = new CompareTargetSiteFeature();
                                                    SiteFeature entity = new SiteFeature();
                                                    // The primary copy only feeds the source row. Target
                                                    // rows come from non-primary copies alone.
                                                    if (!information.IsPrimary)
                                                    {
                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // The null-conditional gives null when this copy has
                                                            // no feature list, as well as when the feature is
                                                            // not in it.
                                                            entity = targetWeb.WebFeatures?.Where(item => item.DisplayName == siteFeature).FirstOrDefault();
                                                        }
                                                        else
                                                        {
                                                            entity = targetWeb.WebFeatures?.Where(item => item.Id.ToString() == siteFeature).FirstOrDefault();
                                                        }

                                                        if (tracker._agentType == AgentType.DifferentAgent)
                                                        {
                                                            // The result is discarded. A feature missing on this
                                                            // target leaves entity null, and no target row is
                                                            // written for it below.
                                                            targetWeb.WebFeatures?.FindIndex
                                                            (
                                                               (item) => item.DisplayName == siteFeature
                                                            );
                                                        }
                                                        else
                                                        {
                                                            targetWeb.WebFeatures?.FindIndex
                                                            (
                                                               (item) => item.Id.ToString() == siteFeature
                                                            );
                                                        }

                                                        // Differences are computed only when the key had a
                                                        // web in sourceWebs and siteFeature1 is not null.
                                                        // Otherwise source.differences stays null, and the
                                                        // Flag below is left unset.
                                                        if (!j.Equals(-1))
                                                        {
                                                            if (siteFeature1 != null)
                                                            {
                                                                var sourceViewModel = new FeatureViewModel(siteFeature1);
                                                                // entity is null here when the feature is missing on
                                                                // this target.
                                                                var targetViewModel = new FeatureViewModel(entity);
                                                                // The result is iterated as strings and its Count is
                                                                // read further down, so any collection of strings
                                                                // works here.
                                                                source.differences = sourceViewModel.GetDifference(targetViewModel);

                                                            }
                                                        }

                                                        if (entity != null)
                                                        {
                                                            sourceSiteFeatureViewModel.Url = entity.Web.Url;
                                                            sourceSiteFeatureViewModel.SiteId = entity.Web.ID;
                                                            sourceSiteFeatureViewModel.ServerRelativeUrl = entity.Web.ServerRelativeUrl;
                                                            sourceSiteFeatureViewModel.SiteUniqueId = entity.Web.uniqueId;
                                                            sourceSiteFeatureViewModel.jobId = entity.Web.JobId;
                                                            sourceSiteFeatureViewModel.SiteFeatureId = entity.Id.ToString();
                                                            sourceSiteFeatureViewModel.SiteFeatureUniqueId = entity.uniqueId;
                                                            sourceSiteFeatureViewModel.SiteFeatureName = entity.Name;
                                                            source.UniqueId = entity.Web.uniqueId;
                                                            source.JobId = entity.Web.JobId;
                                                            // The source entry is shared, so several target rows
                                                            // of the same feature may point to the same source
                                                            // row.
                                                            if (sourceSiteFeatureEntry.uniqueId != 0)
                                                                sourceSiteFeatureViewModel.SourceSiteFeature = sourceSiteFeatureEntry;

                                                            // The differences are joined by appending each one
                                                            // and a comma. For example, "Name" and "Version"
                                                            // give "Name,Version,", and the trailing comma is
                                                            // trimmed below.
                                                            var sourcediffernces = "";

                                                            if (source.differences != null)
                                                            {
                                                                foreach (string t in source.differences)
                                                                    sourcediffernces = sourcediffernces + t + ",";
                                                            }

                                                            if (sourcediffernces != "")
                                                            {
                                                                // Length - 1 drops the single trailing comma. This
                                                                // is reached only when the string is non-empty, so
                                                                // the length is at least 1.
                                                                var str1 = sourcediffernces.Substring(0, sourcediffernces.Length - 1);
                                                                sourceSiteFeatureViewModel.Difference = str1;
                                                            }
                                                            // Three outcomes: a non-empty list gives
                                                            // "Different", an empty list gives "Same", and a
                                                            // null list leaves Flag at its default.
                                                            if (source.differences != null)
                                                            {
                                                                if (source.differences.Count > 0)
                                                                {
                                                                    sourceSiteFeatureViewModel.Flag = "Different";
                                                                }
                                                                else
                                                                {
                                                                    sourceSiteFeatureViewModel.Flag = "Same";
                                                                }
                                                            }
                                                            context.TargetSiteFeatures.Add(sourceSiteFeatureViewModel);
                                                            await
                                                                context.SaveChangesAsync();

                                                        }

                                                    }
                                                }

                                            }
                                        }

                                    }

                                }

                            }

                        }

                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // The exception is logged and not rethrown, so callers see the method
                        // complete. Rows saved before the failure are kept.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TrackBase", "SiteFeature(Web)", ex);
                    }
                    finally
                    {
                        // Commits any changes still pending, such as the deletes when no row was
                        // saved, and runs after a caught exception as well. If this call throws,
                        // the category registration below does not run.
                        context.SaveChanges();
                        // Registers the category once per run. Whether running this method twice
                        // causes a duplicate-key failure depends on dictionarynodes's Add.
                        tracker.dictionarynodes.Add(SPTreeNodeType.SiteFeatures, "Site features");
                    }
                }
            }
        }
    }
}
