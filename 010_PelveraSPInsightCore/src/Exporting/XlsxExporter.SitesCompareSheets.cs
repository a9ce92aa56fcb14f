/*
 * Builds two comparison worksheets, "Sites" and "Site Details", from source and target site
 * records in the database. Source sites and their targeted sites are flattened into one list of
 * view models, target sites with no source are appended, and the list is grouped by
 * server-relative address. For each address, a first pass writes a block of rows with a Same,
 * Different or Details marker on "Sites", and a second pass writes the matching web records as a
 * block on "Site Details". In each pass the first block opens the sheet and later blocks are
 * appended. Both sheets are then cross-linked, so both passes must visit the addresses in the same
 * order.
 */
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
using System.Data;
using DocumentFormat.OpenXml.Spreadsheet;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Writes "Sites" at sheetId and "Site Details" at sheetId + 1, and returns the second id.
        /// For example, a call with 4 fills sheets 4 and 5 and returns 5. The token cts is passed
        /// on to every sheet writer.
        /// </summary>
        public async Task<int> AddCompareSpSheetData(int sheetId, CancellationToken cts)
        {
            // Source sites are read without change tracking because they are only read here.
            List<CompareSourceSite> compareDataSourceSites = await this.dbContext.SourceSites.AsNoTracking().ToListAsync();
            List<CompareSiteViewModel> compareDataSourceSitesvM = new List<CompareSiteViewModel>();
            foreach (var compareDataSourceSite in compareDataSourceSites)
            {
                CompareSiteViewModel compareSiteViewModel = new CompareSiteViewModel();
                compareSiteViewModel.Url = compareDataSourceSite.Url;
                compareSiteViewModel.Id = compareDataSourceSite.SiteId;
                compareSiteViewModel.SiteUniqueId = compareDataSourceSite.SiteUniqueId;
                compareSiteViewModel.ServerRelativeUrl = compareDataSourceSite.ServerRelativeUrl;
                compareSiteViewModel.JobId = compareDataSourceSite.jobId;
                // IsSource is used later to tell whether an address has a source row at all.
                // Source rows leave Difference and Flag unset, so they stay at their defaults.
                compareSiteViewModel.IsSource = true;
                compareDataSourceSitesvM.Add(compareSiteViewModel);

                // When TargetedSites is null, only the source row is added for that site.
                if (compareDataSourceSite.TargetedSites !=null)
                {
                    foreach (var compareDataTargetedSites in compareDataSourceSite.TargetedSites.ToList())
                    {
                        // Each target row carries Difference and Flag, which become the Difference
                        // and Changes columns on "Sites".
                        CompareSiteViewModel compareSiteViewModel1 = new CompareSiteViewModel();
                        compareSiteViewModel1.Url = compareDataTargetedSites.Url;
                        compareSiteViewModel1.ServerRelativeUrl = compareDataTargetedSites.ServerRelativeUrl;
                        compareSiteViewModel1.Id = compareDataTargetedSites.SiteId;
                        compareSiteViewModel1.JobId = compareDataTargetedSites.jobId;
                        compareSiteViewModel1.Difference = compareDataTargetedSites.Difference;
                        compareSiteViewModel1.Flag = compareDataTargetedSites.Flag;
                        compareSiteViewModel1.SiteUniqueId = compareDataTargetedSites.SiteUniqueId;
                        compareSiteViewModel1.IsSource = false;
                        compareDataSourceSitesvM.Add(compareSiteViewModel1);
                    }
                }
                
            }
            List<CompareTargetSite> compareDataTargetSites = new List<CompareTargetSite>();
            // Target sites with no source site are not reached through any TargetedSites
            // collection, so they are loaded separately to make sure they still appear on both
            // sheets.
            compareDataTargetSites = await this.dbContext.TargetSites.AsNoTracking().Where(m => m.SourceSite == null).ToListAsync();
            foreach(var compareDataTargetSite in compareDataTargetSites)
            {
                CompareSiteViewModel compareSiteViewModel1 = new CompareSiteViewModel();
                compareSiteViewModel1.Url = compareDataTargetSite.Url;
                compareSiteViewModel1.ServerRelativeUrl = compareDataTargetSite.ServerRelativeUrl;
                compareSiteViewModel1.Id = compareDataTargetSite.SiteId;
                compareSiteViewModel1.JobId = compareDataTargetSite.jobId;
                compareSiteViewModel1.Difference = compareDataTargetSite.Difference;
                compareSiteViewModel1.Flag = compareDataTargetSite.Flag;
                compareSiteViewModel1.SiteUniqueId = compareDataTargetSite.SiteUniqueId;
                compareSiteViewModel1.IsSource = false;
                compareDataSourceSitesvM.Add(compareSiteViewModel1);
            }
            // Holds one entry per distinct address. Null or empty addresses are kept here and are
            // skipped in both loops below.
            List<string> serverRelativeUrl = compareDataSourceSitesvM.Select(x => x.ServerRelativeUrl).Distinct().ToList();
            // Becomes true once the first non-empty address has opened "Sites".
            bool sitesSheetStarted = false;
            foreach (var serverRelUrl in serverRelativeUrl)
            {
                CompareSiteFeatureViewModel compareSiteFeature = new CompareSiteFeatureViewModel();
                compareSiteFeature.ServerRelativeUrl = serverRelUrl;
                if (compareSiteFeature.ServerRelativeUrl != null && compareSiteFeature.ServerRelativeUrl != "")
                {
                    List<string> result1 = new List<string>();
                    // Holds the distinct IsSource values at this address: [true], [false] or both.
                    // The address was taken from this same list, so at least one row matches and
                    // index 0 is always in range.
                    List<bool> sourceOrSame = compareDataSourceSitesvM.Where(m => m.ServerRelativeUrl == compareSiteFeature.ServerRelativeUrl).Select(x => x.IsSource).Distinct().ToList();
                    // Holds the Difference of every row at this address, in list order, with
                    // source rows giving null. It is taken before any empty row is inserted below.
                    List<string> details = compareDataSourceSitesvM.ToList().Where(m => m.ServerRelativeUrl == compareSiteFeature.ServerRelativeUrl).AsEnumerable().Select(m => m.Difference).ToList();
                    List<CompareSiteViewModel> removeSource = compareDataSourceSitesvM.Where(m => m.ServerRelativeUrl == compareSiteFeature.ServerRelativeUrl).ToList();
                    if (removeSource.Count > 0)
                    {
                        // A result of [false] means the address has only target rows. An empty
                        // view model is put in front in place of the missing source row, so the
                        // source side of the block stays blank.
                        if (sourceOrSame.Count <= 1 && sourceOrSame[0] == false)
                        {
                            var listNew = new List<CompareSiteViewModel>();
                            var itemToCopy = new CompareSiteViewModel();
                            listNew.Add(itemToCopy);
                            listNew.AddRange(removeSource);
                            removeSource = listNew;
                        }
                        // With one row there is nothing to compare against, so the address is
                        // marked "Details". With two or more rows, the second row's Difference
                        // decides the marker, which is why the placeholder row above must be
                        // inserted first.
                        if (details.Count > 1)
                        {
                            // A null Difference on the second row counts as no recorded change and
                            // gives "Same".
                            if (details[1] != null)
                            {
                                // Difference holds a comma-separated list of changes, and the
                                // marker is chosen from how many entries the split produces.
                                int diff = details[1].Split(',').ToArray().Count();
                                // For example, a Difference of "Title,Language" splits into 2
                                // entries and gives "Different".
                                if(diff > 0)
                                {
                                    result1.Add("Different");
                                }
                                else
                                {
                                    result1.Add("Same");
                                }
                            }
                            else
                            {
                                result1.Add("Same");
                            }
                        }

                        else
                        {
                            result1.Add("Details");
                        }
                        // The first address written opens the sheet and its header through
                        // UpdateCompareDifferentSheet. Later addresses are appended through
                        // UpdateCompareSameSheet, so this branch depends on the order of
                        // serverRelativeUrl.
                        if (!sitesSheetStarted)
                        {
                            sitesSheetStarted = true;
                            // Each row is projected to the columns Guid, Address, JobId,
                            // AddressToCopySite, Difference and Changes and ordered by Id. result1
                            // carries the one marker for the whole block. When indicator is set,
                            // the callback writes progress text into it.
                            UpdateCompareDifferentSheet("Sites", sheetId, removeSource.OrderBy(m => m.Id).Select(x => new
                            {
                                Guid = x.SiteUniqueId,
                                Address = x.Url,
                                JobId = x.JobId,
                                AddressToCopySite = x.ServerRelativeUrl,
                                Difference = x.Difference,
                                Changes = x.Flag
                            }).AsEnumerable(), SheetType.CoreResultFileSite, indicator != null ? new Action<string>(text => indicator.Text = text) : null, cts, result1, true);
                        }
                        else
                        {
                            // Uses the same projection and marker list as the opening call, so
                            // appended blocks line up under the header it wrote.
                            UpdateCompareSameSheet("Sites", sheetId, removeSource.OrderBy(m => m.Id).Select(x => new
                            {
                                Guid = x.SiteUniqueId,
                                Address = x.Url,
                                JobId = x.JobId,
                                AddressToCopySite = x.ServerRelativeUrl,
                                Difference = x.Difference,
                                Changes = x.Flag
                            }).AsEnumerable(), 1, indicator != null ? new Action<string>(text => indicator.Text = text) : null, cts, result1, true);
                        }
                    }

                }
            }
            // "Site Details" is written at the next sheet id, and that id is the one returned.
            sheetId++;
            bool detailsSheetStarted = false;

            foreach (var serverRelUrl in serverRelativeUrl)
            {
                
                // Starts empty for each address and is replaced by the query result below.
                List<Web> data = new List<Web>();
              
                CompareSiteFeatureViewModel compareSiteFeature = new CompareSiteFeatureViewModel();
                compareSiteFeature.ServerRelativeUrl = serverRelUrl;
                if (compareSiteFeature.ServerRelativeUrl != "" && compareSiteFeature.ServerRelativeUrl != null)
                {
                    List<bool> sourceOrSame = compareDataSourceSitesvM.Where(m => m.ServerRelativeUrl == compareSiteFeature.ServerRelativeUrl).Select(x => x.IsSource).Distinct().ToList();
                    string ServerRelativeUrl = compareSiteFeature.ServerRelativeUrl;
                    // The web rows for this address are matched through SiteUniqueId against
                    // Web.uniqueId.
                    var resultContentTypeUniqueId = compareDataSourceSitesvM.Where(m => m.ServerRelativeUrl == ServerRelativeUrl).Select(m => m.SiteUniqueId).Distinct().ToList();
                    // Loads every web record whose uniqueId is among this address's site ids.
                    // Entity Framework turns the Contains call into a set filter in the query. If
                    // the list of ids is empty, no rows come back.
                    data = await this.dbContext.Webs.Where(m => resultContentTypeUniqueId.Contains(m.uniqueId)).ToListAsync();
                    // When no web matches, the address still gets a blank block on "Site
                    // Details", so the blocks stay in step with the rows on "Sites" that
                    // CompareHyperlinks links by position.
                    if (data.Count == 0)
                        data.Add(new Web());
                    if (data.Count > 0)
                    {
                        var listNew = new List<Web>();
                        var itemToCopy = new Web();
                        // Applies the same rule as on "Sites": when only target rows exist, an
                        // empty Web goes first. This keeps the source and target positions of each
                        // block matching between the two sheets.
                        if (sourceOrSame.Count <= 1 && sourceOrSame[0] == false)
                        {

                            listNew.Add(itemToCopy);
                            listNew.AddRange(data);
                            data = listNew;
                        }
                        if (!detailsSheetStarted)
                        {
                            detailsSheetStarted = true;
                            
                            // Quota values are divided by 1024 when present and nulls pass through
                            // unchanged, so 2048 becomes 2. All other fields are copied as they
                            // are.
                            UpdateCompareDifferentSheet("Site Details", sheetId, data.OrderBy(m => m.Id).Select(x => new WebViewModel
                            {
                                Title = x.Title,
                                ServerRelativeUrl = x.ServerRelativeUrl,
                                Url = x.Url,
                                Description = x.Description,
                                ExternalSecurityProvider = x.ExternalSecurityProvider,
                                QuotaStorageHardLimit = (x.QuotaStorageHardLimit != null) ? (x.QuotaStorageHardLimit / 1024) : x.QuotaStorageHardLimit,
                                QuotaStorageWarningLevel = (x.QuotaStorageWarningLevel != null) ? (x.QuotaStorageWarningLevel / 1024) : x.QuotaStorageWarningLevel,
                                QuotaTemplate = x.QuotaTemplate,
                                UseSearchDataFromSubsites = x.UseSearchDataFromSubsites,
                                WelcomePageUrl = x.WelcomePageUrl,
                                Admins = x.Admins,
                                Language = x.Language,
                                Created = x.Created,
                                Theme = x.Theme,
                                ResourcePathConsumedValue = x.ResourcePathConsumedValue

                            }), SheetType.CoreResultFileSite, indicator != null ? new Action<string>(text => indicator.Text = text) : null, cts);

                        }
                        else
                        {
                            // Appends this address's block below the earlier ones, using the same
                            // WebViewModel projection as the opening call.
                            UpdateCompareSameSheet("Site Details", sheetId, data.OrderBy(m => m.Id).Select(x => new WebViewModel
                            {
                                Title = x.Title,
                                ServerRelativeUrl = x.ServerRelativeUrl,
                                Url = x.Url,
                                Description = x.Description,
                                ExternalSecurityProvider = x.ExternalSecurityProvider,
                                QuotaStorageHardLimit = (x.QuotaStorageHardLimit != null) ? (x.QuotaStorageHardLimit / 1024) : x.QuotaStorageHardLimit,
                                QuotaStorageWarningLevel = (x.QuotaStorageWarningLevel != null) ? (x.QuotaStorageWarningLevel / 1024) : x.QuotaStorageWarningLevel,
                                QuotaTemplate = x.QuotaTemplate,
                                UseSearchDataFromSubsites = x.UseSearchDataFromSubsites,
                                WelcomePageUrl = x.WelcomePageUrl,
                                Admins = x.Admins,
                                Language = x.Language,
                                Created = x.Created,
                                Theme = x.Theme,
                                ResourcePathConsumedValue = x.ResourcePathConsumedValue

                            }), 3, indicator != null ? new Action<string>(text => indicator.Text = text) : null, cts);
                        }
                    }
                }
            }
            
                // Runs only after both sheets hold all their blocks, because the links pair rows
                // of "Sites" with blocks of "Site Details".
                CompareHyperlinks("Sites", "Site Details");
                // Returns the id of "Site Details", not the next free id.
                return sheetId;
            
        }
    }
}
