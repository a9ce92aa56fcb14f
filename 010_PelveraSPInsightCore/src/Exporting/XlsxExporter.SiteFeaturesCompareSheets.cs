/*
 * Builds two comparison worksheets for site features from the database behind `SharePointContext`:
 * an overview sheet and a details sheet. The first sheet is written at `sheetId`, the second at
 * the next id, and then `CompareHyperlinks` links them. Source features, each followed by its
 * targeted features, and then the unmatched target features are flattened into one list of
 * `CompareSiteFeatureViewModel` rows. Both passes walk that list grouped by server-relative URL
 * and then by feature name, writing one block per group. The overview blocks hold each row's
 * `Difference` text; the detail blocks hold the `SiteFeatures` records that match the group's
 * unique ids.
 */
namespace Pelvera.SPInsight.Core.Exporting
{
    using DocumentFormat.OpenXml;
    using DocumentFormat.OpenXml.Packaging;
    using DocumentFormat.OpenXml.Spreadsheet;
    using System;
    using System.Collections.Generic;
    using System.Data.Entity;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using Pelvera.SPInsight.Core.Compare.DataModels;
    using Pelvera.SPInsight.Core.Compare.ViewModels;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.Models.ViewModels;
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes the overview onto `sheetId` and the details onto `sheetId + 1`, and returns the
        /// details id; for example, a call with 3 fills sheets 3 and 4 and returns 4. `cts` and the
        /// `indicator` callback are passed through to every sheet-writing call.
        /// </summary>
        public async Task<int> CompareSiteFeature(int sheetId, CancellationTokenSource cts)
        {
            // The context stays open for the whole method because the details pass runs a query
            // per feature group; it is disposed only after the hyperlinks are added.
            using (var context = new SharePointContext(this.connectionString))
            {
                // Every source record becomes one row with `IsSource` set to true; `Flag` and
                // `Difference` are not copied for source rows, so they keep their default values,
                // and only source rows carry a `JobId`.
                var comparesiteFeatures = await context.SourceSiteFeatures.AsNoTracking().ToListAsync();
                var compareSiteFeatureViewModel = new List<CompareSiteFeatureViewModel>();
                foreach (CompareSourceSiteFeature comparesiteFeature in comparesiteFeatures)
                {
                    var compareSiteFeatureViewModel1 = new CompareSiteFeatureViewModel();

                    compareSiteFeatureViewModel1.SiteId = comparesiteFeature.SiteId;
                    compareSiteFeatureViewModel1.ServerRelativeUrl = comparesiteFeature.ServerRelativeUrl;
                    compareSiteFeatureViewModel1.SiteFeatureId = comparesiteFeature.SiteFeatureId;
                    compareSiteFeatureViewModel1.SiteFeatureUniqueId = comparesiteFeature.SiteFeatureUniqueId;
                    compareSiteFeatureViewModel1.SiteFeatureName = comparesiteFeature.SiteFeatureName;
                    compareSiteFeatureViewModel1.Url = comparesiteFeature.Url;
                    compareSiteFeatureViewModel1.JobId = comparesiteFeature.jobId;
                    compareSiteFeatureViewModel1.IsSource = true;
                    compareSiteFeatureViewModel.Add(compareSiteFeatureViewModel1);

                    // Each targeted feature is added right after its source row, so within a URL
                    // and name group the source row comes first. The overview label below depends
                    // on this, because it reads the `Flag` at index 1.
                    if (comparesiteFeature.TargetedSiteFeatures != null)
                    {
                        foreach (var targets in comparesiteFeature.TargetedSiteFeatures.ToList())
                        {
                            var compareTargetSiteFeatureViewModel = new CompareSiteFeatureViewModel();

                            compareTargetSiteFeatureViewModel.SiteId = targets.SiteId;
                            compareTargetSiteFeatureViewModel.ServerRelativeUrl = targets.ServerRelativeUrl;
                            compareTargetSiteFeatureViewModel.SiteFeatureId = targets.SiteFeatureId;
                            compareTargetSiteFeatureViewModel.SiteFeatureUniqueId = targets.SiteFeatureUniqueId;
                            compareTargetSiteFeatureViewModel.SiteFeatureName = targets.SiteFeatureName;
                            compareTargetSiteFeatureViewModel.Url = targets.Url;
                            compareTargetSiteFeatureViewModel.Flag = targets.Flag;
                            compareTargetSiteFeatureViewModel.Difference = targets.Difference;
                            compareTargetSiteFeatureViewModel.IsSource = false;
                            compareSiteFeatureViewModel.Add(compareTargetSiteFeatureViewModel);
                        }
                    }
                }
                // Targets with no linked source are added last, marked as non-source; their groups
                // have no source row.
                var comparetargetSiteFeatures = await context.TargetSiteFeatures.AsNoTracking().Where(m=>m.SourceSiteFeature == null).ToListAsync();
                foreach (CompareTargetSiteFeature comparetargetSiteFeature in comparetargetSiteFeatures)
                {
                    var compareTargetSiteFeatureViewModel = new CompareSiteFeatureViewModel();

                    compareTargetSiteFeatureViewModel.SiteId = comparetargetSiteFeature.SiteId;
                    compareTargetSiteFeatureViewModel.ServerRelativeUrl = comparetargetSiteFeature.ServerRelativeUrl;
                    compareTargetSiteFeatureViewModel.SiteFeatureId = comparetargetSiteFeature.SiteFeatureId;
                    compareTargetSiteFeatureViewModel.SiteFeatureUniqueId = comparetargetSiteFeature.SiteFeatureUniqueId;
                    compareTargetSiteFeatureViewModel.SiteFeatureName = comparetargetSiteFeature.SiteFeatureName;
                    compareTargetSiteFeatureViewModel.Url = comparetargetSiteFeature.Url;
                    compareTargetSiteFeatureViewModel.Flag = comparetargetSiteFeature.Flag;
                    compareTargetSiteFeatureViewModel.Difference = comparetargetSiteFeature.Difference;
                    compareTargetSiteFeatureViewModel.IsSource = false;
                    compareSiteFeatureViewModel.Add(compareTargetSiteFeatureViewModel);
                }

                // This variable is reused in both passes to hold the distinct feature names of the
                // current URL.
                var compareServerRelativeUrl = new List<string>();
                var overviewStarted = false;
                // `Distinct` keeps the URLs in first-seen order, so the source-derived URLs are
                // visited before URLs that only unmatched targets have; this order decides which
                // group starts each sheet.
                var ServerRelativeUrls = compareSiteFeatureViewModel.Select(m => m.ServerRelativeUrl).Distinct().ToList();

                foreach (var ServerRelativeUrl in ServerRelativeUrls)
                {
                    // Rows with a null URL are skipped, so they appear on neither sheet.
                    if (ServerRelativeUrl != null)
                    {
                        compareServerRelativeUrl = compareSiteFeatureViewModel.Where(c => c.ServerRelativeUrl == ServerRelativeUrl).Select(c => c.SiteFeatureName).Distinct().ToList();
                        foreach (var comparesiteFeatureName in compareServerRelativeUrl)
                        {
                            // Rows whose feature name is null or empty are skipped in both passes.
                            if (comparesiteFeatureName != null && comparesiteFeatureName != "")
                            {
                                var name = new List<string>();

                                // This lookup matches on the feature name within the current URL
                                // only. The details pass below also filters by
                                // URL.
                                var compareSiteFeatureName1 = compareSiteFeatureViewModel.Where(c => c.SiteFeatureName == comparesiteFeatureName && c.ServerRelativeUrl == ServerRelativeUrl).Select(c => c.IsSource).Distinct().ToList();

                                // These are the `Flag` values of the group in list order; for a
                                // group that has a source, index 0 is the source row's default
                                // `Flag`.
                                var comparesiteFeatureView1 = compareSiteFeatureViewModel.ToList().AsEnumerable().Where(c => c.SiteFeatureName == comparesiteFeatureName && c.ServerRelativeUrl == ServerRelativeUrl).Select(c => c.Flag).ToList();
                                var comparesiteFeatureView2 = compareSiteFeatureViewModel.ToList().AsEnumerable().Where(c => c.SiteFeatureName == comparesiteFeatureName && c.ServerRelativeUrl == ServerRelativeUrl).ToList();

                                // Each row of the group becomes a `CompareTest` that carries only
                                // the row's `Difference` text in `SiteFeatureName`, including a
                                // null `Difference` for a source row.
                                var compareSiteFeaturesViewModel = comparesiteFeatureView2.Select(c => new CompareTest
                                {
                                    SiteFeatureName = c.Difference
                                }).ToList();

                                // This count is always at least 1, because the name came from a
                                // row with this URL, so index 0 of `compareSiteFeatureName1` below
                                // always exists.
                                if (compareSiteFeaturesViewModel.Count > 0)
                                {
                                    var tempCompareSiteFeaturesViewModel = new List<CompareTest>();
                                    var isNew = new CompareTest();
                                    // Only one distinct `IsSource` value means the group is all
                                    // source or all target; for an all-target group an empty
                                    // `CompareTest` is put first. Example: a feature found only on
                                    // the target with two rows becomes [empty, diff1, diff2].
                                    if (compareSiteFeatureName1.Count <= 1)
                                    {
                                        if (!compareSiteFeatureName1[0] == true)
                                        {
                                            tempCompareSiteFeaturesViewModel.Add(isNew);
                                            tempCompareSiteFeaturesViewModel.AddRange(compareSiteFeaturesViewModel);
                                            compareSiteFeaturesViewModel = tempCompareSiteFeaturesViewModel;
                                        }
                                    }

                                    // A group of one row is labelled "Details". Otherwise the
                                    // second row's `Flag` decides: a null `Flag` gives "Same".
                                    // `Split` always returns at least one element, so any non-null
                                    // `Flag`, even an empty one, gives "Different".
                                    if (comparesiteFeatureView1.Count > 1)
                                    {
                                        if (comparesiteFeatureView1[1] != null)
                                        {
                                            var countFlag = (comparesiteFeatureView1[1].Split(',')).ToArray().Count();
                                            if (countFlag > 0)
                                            {
                                                name.Add("Different");
                                            }
                                            else
                                            {
                                                name.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            name.Add("Same");
                                        }
                                    }
                                    else
                                    {
                                        name.Add("Details");
                                    }

                                    // The first feature written goes through
                                    // UpdateCompareDifferentSheet, which starts the sheet. Every
                                    // later feature is added through UpdateCompareSameSheet onto
                                    // the same sheetId. Changing the order of the URLs or names
                                    // changes which row starts the sheet.
                                    if (!overviewStarted)
                                    {
                                        overviewStarted = true;
                                        // The callback wrapper is null when no indicator is set,
                                        // and it checks `indicator` again each time it runs. The
                                        // label list goes in as `name`, with `true` as the last
                                        // argument; the details pass passes null and `false`
                                        // instead.
                                        this.UpdateCompareDifferentSheet<CompareTest>("Site Features", sheetId, compareSiteFeaturesViewModel, SheetType.CompareDifferentSheet, (this.indicator != null) ? (Action<string>)((message) => { if (this.indicator != null) this.indicator(message); }) : null, cts, name, true);
                                    }
                                    else
                                    {
                                        // Later overview groups are passed
                                        // `SheetType.CompareSameSheet` as an int, on the same
                                        // `sheetId` as the first call.
                                        this.UpdateCompareSameSheet<CompareTest>("Site Features", sheetId, compareSiteFeaturesViewModel, (int)SheetType.CompareSameSheet, (this.indicator != null) ? (Action<string>)((message) => { if (this.indicator != null) this.indicator(message); }) : null, cts, name, true);
                                    }
                                }
                            }
                        }
                    }
                }
                // The details pass writes to the next sheet id, and this incremented value is what
                // the method returns.
                sheetId++;
                // This flag plays the same role as `overviewStarted`: only the first written
                // details group calls `UpdateCompareDifferentSheet`.
                var detailsStarted = false;
                // Comparing Site Feature Details
                foreach (var ServerRelativeUrl in ServerRelativeUrls)
                {
                    if (ServerRelativeUrl != null)
                    {
                        // This is a deferred query over the in-memory list, evaluated once when
                        // the distinct names are built on the next line.
                        var compareSiteFeature = compareSiteFeatureViewModel.Where(c => c.ServerRelativeUrl == ServerRelativeUrl);
                        compareServerRelativeUrl = compareSiteFeature.Select(c => c.SiteFeatureName).Distinct().ToList();
                        foreach (var comparesiteFeatureName in compareServerRelativeUrl)
                        {
                            if (comparesiteFeatureName != null && comparesiteFeatureName != "")
                            {
                                // Like the overview pass, this filters by both name and URL, so
                                // features with the same name on other sites do not affect the new
                                // or existing check.
                                var isNewColumnName = compareSiteFeatureViewModel.Where(c => c.SiteFeatureName == comparesiteFeatureName && c.ServerRelativeUrl == ServerRelativeUrl).Select(c => c.IsSource).Distinct().ToList();

                                // The distinct unique ids of every row in the group, source and
                                // target, are sent to the database as a `Contains` filter, which
                                // runs one query per URL and name pair.
                                var contentTypeUniqueId = compareSiteFeatureViewModel.Where(c => c.SiteFeatureName == comparesiteFeatureName && c.ServerRelativeUrl == ServerRelativeUrl).Select(c => c.SiteFeatureUniqueId).Distinct().ToList();
                                // The number of detail records can differ from the number of
                                // comparison rows: ids with no record add nothing, and several
                                // records that share an id are all returned.
                                var siteFeaturesList = await context.SiteFeatures.AsNoTracking().Where(m => contentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();

                                // If the group has no stored detail records, nothing is written
                                // for it, and a later group may then be the one that starts the
                                // details sheet.
                                if (siteFeaturesList.Count > 0)
                                {
                                    var tempSiteFeature = new List<Models.DataModels.SiteFeature>();
                                    var isNewColumn = new Models.DataModels.SiteFeature();
                                    // As in the overview pass, index 0 exists here because the
                                    // group has at least one comparison row.
                                    if (isNewColumnName.Count <= 1)
                                    {
                                        // This is the same rule as in the overview pass: when only
                                        // target rows exist, an empty SiteFeature fills the source
                                        // slot. The empty entry is then written before the target
                                        // rows.
                                        if (!isNewColumnName[0] == true)
                                        {
                                            tempSiteFeature.Add(isNewColumn);
                                            tempSiteFeature.AddRange(siteFeaturesList);
                                            siteFeaturesList = tempSiteFeature;
                                        }
                                    }
                                    if (!detailsStarted)
                                    {
                                        detailsStarted = true;
                                        // Only this first call replaces a null or empty `name` and
                                        // `fileName` with ""; the `Select` is lazy and is
                                        // projected inside the called method. The placeholder
                                        // `SiteFeature` also goes through this mapping.
                                        this.UpdateCompareDifferentSheet<FeatureViewModel>("Site Features Details", sheetId, siteFeaturesList.Select(m => new FeatureViewModel
                                        {
                                            name = (m.name == null || m.name == "") ? "" : m.name,
                                            description = m.description,
                                            upgradable = m.upgradable,
                                            categoryName = m.categoryName,
                                            hidden = m.hidden,
                                            receiver = m.receiver,
                                            receiverAssembly = m.receiverAssembly,
                                            receiverClass = m.receiverClass,
                                            activateByDefault = m.activateByDefault,
                                            scope = m.scope,
                                            overwrite = m.overwrite,
                                            fileName = (m.fileName == null || m.fileName == "") ? "" : m.fileName,
                                            version = m.version,
                                            VendorInfo = m.VendorInfo,
                                            PartialTrust = m.PartialTrust,
                                            usingWebPart = m.usingWebPart,
                                            usingListInstance = m.usingListInstance,
                                            usingWorkflow = m.usingWorkflow,
                                            usingPublishing = m.usingPublishing,
                                            AllowSiteCollectionFullControl = m.AllowSiteCollectionFullControl,
                                            Rank = m.Rank,
                                        }), SheetType.CompareDifferentSheet, (this.indicator != null) ? (Action<string>)((message) => { if (this.indicator != null) this.indicator(message); }) : null, cts, null, false);
                                    }
                                    else
                                    {
                                        // Later details groups pass `name` and `fileName`
                                        // unchanged and use `SheetType.CompareSameDetailsSheet`
                                        // rather than the overview's `CompareSameSheet`.
                                        this.UpdateCompareSameSheet<FeatureViewModel>("Site Features Details", sheetId, siteFeaturesList.Select(m => new FeatureViewModel
                                        {
                                            name = m.name,
                                            description = m.description,
                                            upgradable = m.upgradable,
                                            categoryName = m.categoryName,
                                            hidden = m.hidden,
                                            receiver = m.receiver,
                                            receiverAssembly = m.receiverAssembly,
                                            receiverClass = m.receiverClass,
                                            activateByDefault = m.activateByDefault,
                                            scope = m.scope,
                                            overwrite = m.overwrite,
                                            fileName = m.fileName,
                                            version = m.version,
                                            VendorInfo = m.VendorInfo,
                                            PartialTrust = m.PartialTrust,
                                            usingWebPart = m.usingWebPart,
                                            usingListInstance = m.usingListInstance,
                                            usingWorkflow = m.usingWorkflow,
                                            usingPublishing = m.usingPublishing,
                                            AllowSiteCollectionFullControl = m.AllowSiteCollectionFullControl,
                                            Rank = m.Rank,
                                        }), (int)SheetType.CompareSameDetailsSheet, (this.indicator != null) ? (Action<string>)((message) => { if (this.indicator != null) this.indicator(message); }) : null, cts, null, false);
                                    }
                                }
                            }
                        }
                    }
                }
                // Both sheets are fully written before this call, which refers to them by the same
                // names used when writing them.
                this.CompareHyperlinks("Site Features", "Site Features Details");
            }
            // The returned id is that of the details sheet, not the overview sheet that the caller
            // passed in.
            return sheetId;
        }
    }
}
