/*
 * Builds two comparison worksheets of site users, a per-user summary and a details sheet, from the
 * source and target user tables. Source users with their linked target users, then target users
 * with no source user, are flattened into one list of view models. That list is grouped by site
 * URL and user name, and each group's target rows are written. The first group written creates a
 * sheet and later groups are appended, tracked by two local flags. The sheet id is advanced once
 * between the two sheets, and the two sheet names are passed to CompareHyperlinks at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Data.Entity;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Returns the sheet id after one increment. For example, a call with 5 writes the summary
        /// as sheet 5, writes the details as sheet 6 and returns 6.
        /// </summary>
        public async Task<int> AddCompareSiteUsersSheetAsync(int sheetId, CancellationToken cts)
        {
            // The context stays open for the whole method because the details loop queries it once
            // per site and user pair.
            using (SharePointContext dbContext = new SharePointContext(this.connectionString))
            {
                List<CompareSourceUser> sourceUsers = new List<CompareSourceUser>();
                // Rows are loaded with AsNoTracking, so the context does not track them.
                sourceUsers = await dbContext.SourceSiteUsers.AsNoTracking().ToListAsync();
                List<CompareUserViewModel> compareusers = new List<CompareUserViewModel>();
                foreach (CompareSourceUser su in sourceUsers)
                {

                    // The source row gets JobId and IsSource true but no Flag or Difference. The
                    // rows written below come only from rows with IsSource false.
                    CompareUserViewModel compareUserViewModel = new CompareUserViewModel();
                    compareUserViewModel.SiteId = su.SiteId;
                    compareUserViewModel.ServerRelativeUrl = su.ServerRelativeUrl;
                    compareUserViewModel.UserId = su.UserId;
                    compareUserViewModel.UserUniqueId = su.UserUniqueId;
                    compareUserViewModel.UserName = su.UserName;
                    compareUserViewModel.Url = su.Url;
                    compareUserViewModel.JobId = su.jobId;
                    compareUserViewModel.IsSource = true;

                    compareusers.Add(compareUserViewModel);

                    // A source user with no linked targets adds only its own row, so that user
                    // writes nothing to either sheet.
                    if (su.TargetedUsers != null)
                    {
                        foreach (CompareTargetUser tu in su.TargetedUsers.ToList())
                        {

                            // Target rows copy Flag and Difference for the summary's flag
                            // description.
                            CompareUserViewModel TargetUser = new CompareUserViewModel();
                            TargetUser.SiteId = tu.SiteId;
                            TargetUser.ServerRelativeUrl = tu.ServerRelativeUrl;
                            TargetUser.UserId = tu.UserId;
                            TargetUser.UserUniqueId = tu.UserUniqueId;
                            TargetUser.UserName = tu.UserName;
                            TargetUser.Url = tu.Url;
                            TargetUser.Flag = tu.Flag;
                            TargetUser.Difference = tu.Difference;
                            TargetUser.IsSource = false;

                            compareusers.Add(TargetUser);
                        }
                    }
                }

                List<CompareTargetUser> notnullTargetUsers = new List<CompareTargetUser>();
                // Loads target users whose SourceUser is null, so users found only on the target
                // side still get a group below.
                notnullTargetUsers = await dbContext.TargetSiteUsers.AsNoTracking().Where(m => m.SourceUser == null).ToListAsync();
                foreach (CompareTargetUser tu in notnullTargetUsers)
                {
                    CompareUserViewModel TargetUser = new CompareUserViewModel();
                    TargetUser.SiteId = tu.SiteId;
                    TargetUser.ServerRelativeUrl = tu.ServerRelativeUrl;
                    TargetUser.UserId = tu.UserId;
                    TargetUser.UserUniqueId = tu.UserUniqueId;
                    TargetUser.UserName = tu.UserName;
                    TargetUser.Url = tu.Url;
                    TargetUser.Flag = tu.Flag;
                    TargetUser.Difference = tu.Difference;
                    TargetUser.IsSource = false;

                    compareusers.Add(TargetUser);
                }


                List<string> tSiteUrls = new List<string>();
                List<string> tSiteUserName = new List<string>();
                bool summarySheetCreated = false;
                bool detailsSheetCreated = false;

                // Distinct URLs can include null, which is skipped below.
                tSiteUrls = compareusers.Select(c => c.ServerRelativeUrl).Distinct().ToList();
                foreach (string su in tSiteUrls)
                {
                    if (su != null)
                    {
                        // Null and empty names are skipped, so users without a name are never
                        // exported.
                        tSiteUserName = compareusers.Where(c => c.ServerRelativeUrl == su).Select(c => c.UserName).Distinct().ToList();
                        foreach (string name in tSiteUserName)
                        {
                            if (name != "" && name != null)
                            {
                                List<string> HideFlagsComparLine = new List<string>();
                                // Rows are gathered by UserName for the site in su only. This
                                // list is never empty, because name was taken from compareusers
                                // for su.
                                List<bool> UniqueFlagValues = compareusers.Where(c => c.ServerRelativeUrl == su && c.UserName == name).Select(c => c.IsUnique).Distinct().ToList();
                                // FlagValues is built from the same filter and order as
                                // compareUserRows, one flag description per target row. It is not
                                // trimmed when compareUserRows is replaced below.
                                List<string> FlagValues = compareusers.Where(c => c.ServerRelativeUrl == su && c.UserName == name && c.IsSource == false).AsEnumerable().Select(c => c.FlagDesc).ToList();
                                // Only target rows are mapped to the export model.
                                List<CompareUserExportModel> compareUserRows = compareusers.Where(c => c.ServerRelativeUrl == su && c.UserName == name && c.IsSource == false).AsEnumerable().Select(c => ReflectionHelper.MapContentTypeData(c)).ToList();

                                if (compareUserRows.Count > 0)
                                {
                                    List<CompareUserExportModel> newcontenttypes = new List<CompareUserExportModel>();
                                    CompareUserExportModel SourceObject = new CompareUserExportModel();
                                    // When every row in the group has IsUnique false, the rows
                                    // become a blank export model followed by the first target row
                                    // only. For example, three such target rows are written as a
                                    // blank row plus the first one.
                                    if (UniqueFlagValues.Count <= 1 && UniqueFlagValues[0] == false)
                                    {
                                        newcontenttypes.Add(SourceObject);
                                        newcontenttypes.Add(compareUserRows[0]);
                                        compareUserRows = newcontenttypes;
                                    }
                                    // More than one flag description means the group had at least
                                    // two target rows. The second description then decides the
                                    // marker. Otherwise the marker is "Details".
                                    if (FlagValues.Count > 1)
                                    {
                                        if (FlagValues[1] != null)
                                        {

                                            // Split returns at least one element for a non-null
                                            // string, so count here is one or more.
                                            int count = FlagValues[1].Split(',').ToArray().Count();
                                            if (count > 0)
                                            {
                                                HideFlagsComparLine.Add("Different");
                                            }
                                            else
                                            {
                                                HideFlagsComparLine.Add("Same");
                                            }
                                        }
                                        else
                                        {
                                            HideFlagsComparLine.Add("Same");
                                        }

                                    }
                                    else
                                    {
                                        HideFlagsComparLine.Add("Details");
                                    }
                                    // Only the first user written creates the sheet.
                                    // Every later user is appended to it.
                                    if (!summarySheetCreated)
                                    {
                                        // The indicator callback ignores its string argument and
                                        // reports this.sheetId, the instance field, rather than
                                        // the sheetId parameter.
                                        this.UpdateCompareDifferentSheet<CompareUserExportModel>("Site Users", sheetId, compareUserRows, SheetType.ContentTypes, this.indicator != null ? (Action<string>)(val => this.indicator(this.sheetId)) : null, cts, HideFlagsComparLine, true);
                                        summarySheetCreated = true;
                                    }
                                    else
                                    {
                                        this.UpdateCompareSameSheet<CompareUserExportModel>("Site Users", sheetId, compareUserRows, (int)SheetType.ContentTypeDetails, this.indicator != null ? (Action<string>)(val => this.indicator(this.sheetId)) : null, cts, HideFlagsComparLine, true);
                                    }
                                }
                            }
                        }
                    }
                }
                // The increment comes after every summary group has been written, so all of them
                // share the first id and every details group uses the next one.
                sheetId++;

                foreach (string su1 in tSiteUrls)
                {
                    if (su1 == null)
                    {
                        continue;
                    }
                    // Groups are formed the same way as for the summary, so each details group
                    // matches a summary group.
                    tSiteUserName = compareusers.Where(c => c.ServerRelativeUrl == su1).Select(c => c.UserName).Distinct().ToList();
                    foreach (string name in tSiteUserName)
                    {
                        if (name != "" && name != null)
                        {
                            // This list is never empty for the same reason as above: name was
                            // taken from compareusers for su1.
                            List<bool> UniqueFlagValues = compareusers.Where(c => c.ServerRelativeUrl == su1 && c.UserName == name).Select(c => c.IsUnique).Distinct().ToList();

                            // UserId values of the group's target rows are matched against the
                            // uniqueId column of Users.
                            List<int> contentTypesId = compareusers.Where(c => c.ServerRelativeUrl == su1 && c.UserName == name && c.IsSource == false).Select(c => c.UserId).Distinct().ToList();

                            // This issues one database query for each site and user pair.
                            var targetUsers = await dbContext.Users.AsNoTracking().Where(m => contentTypesId.Contains(m.uniqueId)).ToListAsync();

                            // if any result is there yet to process
                            if (targetUsers.Count > 0)
                            {
                                List<User> newcontenttypes = new List<User>();
                                User SourceObject = new User();
                                // The same trimming as in the summary applies here, leaving a
                                // blank User followed by the first matched user.
                                if (UniqueFlagValues.Count <= 1 && UniqueFlagValues[0] == false)
                                {
                                    newcontenttypes.Add(SourceObject);
                                    newcontenttypes.Add(targetUsers[0]);
                                    targetUsers = newcontenttypes;
                                }

                                // The first user written creates the details sheet, and
                                // later users are appended.
                                if (!detailsSheetCreated)
                                {
                                    // Details rows carry no flag markers, unlike the summary call.
                                    this.UpdateCompareDifferentSheet<Pelvera.SPInsight.Core.Models.ViewModels.UserViewModel>("Site Users Details", sheetId, targetUsers.Select(ReflectionHelper.MapContentTypeData), SheetType.ContentTypes, this.indicator != null ? (Action<string>)(val => this.indicator(this.sheetId)) : null, cts);
                                    detailsSheetCreated = true;
                                }
                                else
                                {
                                    this.UpdateCompareSameSheet<Pelvera.SPInsight.Core.Models.ViewModels.UserViewModel>("Site Users Details", sheetId, targetUsers.Select(ReflectionHelper.MapContentTypeData), (int)SheetType.LayoutsDetails, this.indicator != null ? (Action<string>)(val => this.indicator(this.sheetId)) : null, cts);
                                }
                            }

                        }
                    }
                }


                // This runs even when neither sheet was created because no group had rows.
                this.CompareHyperlinks("Site Users", "Site Users Details");

                return sheetId;
            }
        }
    }
}
