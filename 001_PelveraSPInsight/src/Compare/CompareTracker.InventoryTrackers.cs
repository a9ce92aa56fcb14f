using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.UserControls.Advanced;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// One stored record of a scan job under the key that matches it across jobs.
        /// </summary>
        internal class InventoryRow<T>
        {
            public string Key { get; set; }
            public T Row { get; set; }
        }

        /// <summary>
        /// The trackers of the farm, web application and site administration nodes: Load reads the
        /// records of every compared job from the scan tables, TrackChanges writes one grid row per
        /// key with one cell per job (column order = _settings order, as StartInventory adds
        /// them), marking a record missing from a job and a record whose values differ from the
        /// primary job's record.
        /// </summary>
        internal abstract class InventoryTracker<T> : ITracker, IDisposable where T : class
        {
            protected readonly CompareTracker tracker;
            private readonly string caption;
            private readonly List<Dictionary<string, T>> jobRows = new List<Dictionary<string, T>>();

            protected InventoryTracker(CompareTracker trackerBase, string caption)
            {
                tracker = trackerBase;
                this.caption = caption;
            }

            /// <summary>The job the others are compared with; the node marked primary when not set.</summary>
            internal int? PrimaryJobId { get; set; }

            /// <summary>The records of one job, each with its matching key.</summary>
            protected abstract IQueryable<InventoryRow<T>> Rows(SharePointContext context, int jobId);

            /// <summary>Whether a property takes part in the comparison; all scalar values by default.</summary>
            protected virtual bool IsCompared(PropertyInfo property)
            {
                return true;
            }

            public void Dispose()
            {
            }

            public async Task Load()
            {
                jobRows.Clear();
                using (var context = new SharePointContext(tracker.DBConnectionString.GetConnectionString()))
                {
                    foreach (var setting in tracker._settings)
                    {
                        var rows = new Dictionary<string, T>();
                        foreach (var item in await Rows(context, setting.UniqueId).AsNoTracking().ToListAsync())
                        {
                            string key = item.Key ?? string.Empty;
                            if (!rows.ContainsKey(key))
                                rows.Add(key, item.Row);
                        }
                        jobRows.Add(rows);
                    }
                }
            }

            public async Task TrackChanges()
            {
                if (tracker._treeGridView.InvokeRequired)
                    tracker._treeGridView.Invoke(new Action(FillGrid));
                else
                    FillGrid();
            }

            private void FillGrid()
            {
                if (jobRows.Count == 0)
                    return;
                int primaryJobId = PrimaryJobId ?? tracker.nodeInfoList.Where(m => m.IsPrimary).Select(m => m.JobId).FirstOrDefault();
                int primary = Math.Max(0, tracker._settings.FindIndex(m => m.UniqueId == primaryJobId));
                int columns = Math.Min(jobRows.Count, tracker._treeGridView.Columns.Count);
                var keys = new List<string>();
                foreach (var rows in jobRows)
                    foreach (string key in rows.Keys)
                        if (!keys.Contains(key))
                            keys.Add(key);

                TreeGridNode parent = tracker._treeGridView.Nodes.Add(caption);
                foreach (string key in keys.OrderBy(k => k))
                {
                    TreeGridNode node = parent.Nodes.Add();
                    T source;
                    jobRows[primary].TryGetValue(key, out source);
                    for (int i = 0; i < columns; i++)
                    {
                        System.Windows.Forms.DataGridViewCell cell = node.Cells[i];
                        T target;
                        if (!jobRows[i].TryGetValue(key, out target))
                        {
                            cell.Value = string.Empty;
                            cell.Style.BackColor = Color.MistyRose;
                            continue;
                        }
                        cell.Value = key;
                        if (i == primary)
                            continue;
                        if (source == null)
                        {
                            cell.Style.BackColor = Color.Honeydew;
                            continue;
                        }
                        List<string> changed = Differences(source, target);
                        if (changed.Count > 0)
                        {
                            cell.Style.ForeColor = Color.Red;
                            cell.ToolTipText = string.Join(Environment.NewLine, changed);
                        }
                    }
                }
            }

            /// <summary>The names of the compared scalar properties whose values differ.</summary>
            private List<string> Differences(T source, T target)
            {
                var changed = new List<string>();
                foreach (PropertyInfo property in typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance))
                {
                    Type type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
                    if (!property.CanRead || property.GetIndexParameters().Length > 0)
                        continue;
                    if (!(type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(Guid) || type == typeof(DateTime) || type == typeof(decimal)))
                        continue;
                    if (string.Equals(property.Name, "uniqueId", StringComparison.OrdinalIgnoreCase) || string.Equals(property.Name, "JobId", StringComparison.OrdinalIgnoreCase))
                        continue;
                    if (!IsCompared(property))
                        continue;
                    if (!Equals(property.GetValue(source, null), property.GetValue(target, null)))
                        changed.Add(property.Name);
                }
                return changed;
            }
        }

        internal class Wsps : InventoryTracker<FarmSolution>
        {
            public Wsps(CompareTracker trackerBase) : base(trackerBase, "Farm Solutions") { }

            protected override IQueryable<InventoryRow<FarmSolution>> Rows(SharePointContext context, int jobId)
            {
                return context.FarmSolutions.Where(m => m.JobId == jobId).Select(m => new InventoryRow<FarmSolution> { Key = m.Name, Row = m });
            }
        }

        internal class PasswordKeys : InventoryTracker<Farm>
        {
            public PasswordKeys(CompareTracker trackerBase) : base(trackerBase, "Farm Credentials") { }

            protected override IQueryable<InventoryRow<Farm>> Rows(SharePointContext context, int jobId)
            {
                return context.Farms.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Farm> { Key = m.Name, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name.IndexOf("Password", StringComparison.OrdinalIgnoreCase) >= 0;
            }
        }

        internal class WebApplications : InventoryTracker<WebApplication>
        {
            public WebApplications(CompareTracker trackerBase) : base(trackerBase, "Web Applications") { }

            protected override IQueryable<InventoryRow<WebApplication>> Rows(SharePointContext context, int jobId)
            {
                return context.WebApplications.Where(m => m.JobId == jobId).Select(m => new InventoryRow<WebApplication> { Key = m.Title, Row = m });
            }
        }

        internal class ContentDatabases : InventoryTracker<ContentDatabase>
        {
            public ContentDatabases(CompareTracker trackerBase) : base(trackerBase, "Content Databases") { }

            protected override IQueryable<InventoryRow<ContentDatabase>> Rows(SharePointContext context, int jobId)
            {
                return context.WebApplications.Where(m => m.JobId == jobId)
                    .SelectMany(w => w.ContentDBs.Select(m => new InventoryRow<ContentDatabase> { Key = w.Title + " / " + m.Name, Row = m }));
            }
        }

        internal class SiteContents : InventoryTracker<List>
        {
            public SiteContents(CompareTracker trackerBase) : base(trackerBase, "Site Contents") { }

            protected override IQueryable<InventoryRow<List>> Rows(SharePointContext context, int jobId)
            {
                return context.Lists.Where(m => m.JobId == jobId).Select(m => new InventoryRow<List> { Key = m.ParentWebUrl + " / " + m.Title, Row = m });
            }
        }

        internal class SiteAdministration : InventoryTracker<Web>
        {
            public SiteAdministration(CompareTracker trackerBase) : base(trackerBase, "Site Administration") { }

            protected override IQueryable<InventoryRow<Web>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Web> { Key = m.ServerRelativeUrl, Row = m });
            }
        }

        internal class SiteAdministrationUserInformation : InventoryTracker<User>
        {
            public SiteAdministrationUserInformation(CompareTracker trackerBase) : base(trackerBase, "User Information") { }

            protected override IQueryable<InventoryRow<User>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId)
                    .SelectMany(w => w.WebUsers.Select(m => new InventoryRow<User> { Key = w.ServerRelativeUrl + " / " + m.LoginName, Row = m }));
            }
        }

        internal class SiteAdministrationSiteCaptures : InventoryTracker<AllSiteTemplate>
        {
            public SiteAdministrationSiteCaptures(CompareTracker trackerBase) : base(trackerBase, "Site Captures") { }

            protected override IQueryable<InventoryRow<AllSiteTemplate>> Rows(SharePointContext context, int jobId)
            {
                return context.AllSiteTemplates.Where(m => m.JobId == jobId && m.IsCustomTemplate.ToLower() == "true")
                    .Select(m => new InventoryRow<AllSiteTemplate> { Key = m.SiteUrl + " / " + m.Name, Row = m });
            }
        }

        internal class SiteAdministrationFeature : InventoryTracker<SiteFeature>
        {
            public SiteAdministrationFeature(CompareTracker trackerBase) : base(trackerBase, "Site Features") { }

            protected override IQueryable<InventoryRow<SiteFeature>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId)
                    .SelectMany(w => w.WebFeatures.Select(m => new InventoryRow<SiteFeature> { Key = w.ServerRelativeUrl + " / " + m.Name, Row = m }));
            }
        }

        internal class SiteAdministrationSiteSolution : InventoryTracker<SiteCollectionSolution>
        {
            public SiteAdministrationSiteSolution(CompareTracker trackerBase) : base(trackerBase, "Site Solutions") { }

            protected override IQueryable<InventoryRow<SiteCollectionSolution>> Rows(SharePointContext context, int jobId)
            {
                return context.SiteCollections.Where(m => m.JobId == jobId)
                    .SelectMany(s => s.SiteSolutions.Select(m => new InventoryRow<SiteCollectionSolution> { Key = s.ServerRelativeURL + " / " + m.Name, Row = m }));
            }
        }

        internal class SiteAdministrationApplications : InventoryTracker<WebApplication>
        {
            public SiteAdministrationApplications(CompareTracker trackerBase) : base(trackerBase, "Web Application Configuration") { }

            protected override IQueryable<InventoryRow<WebApplication>> Rows(SharePointContext context, int jobId)
            {
                return context.WebApplications.Where(m => m.JobId == jobId).Select(m => new InventoryRow<WebApplication> { Key = m.Title, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name.StartsWith("Allow", StringComparison.Ordinal) || property.Name.StartsWith("Authentication", StringComparison.Ordinal);
            }
        }

        internal class SiteAdministrationApplicationProperty : InventoryTracker<Farm>
        {
            public SiteAdministrationApplicationProperty(CompareTracker trackerBase) : base(trackerBase, "Farm Properties") { }

            protected override IQueryable<InventoryRow<Farm>> Rows(SharePointContext context, int jobId)
            {
                return context.Farms.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Farm> { Key = m.Name, Row = m });
            }
        }

        internal class SiteAdministrationApplicationSolution : InventoryTracker<FarmSolution>
        {
            public SiteAdministrationApplicationSolution(CompareTracker trackerBase) : base(trackerBase, "Deployed Solutions") { }

            protected override IQueryable<InventoryRow<FarmSolution>> Rows(SharePointContext context, int jobId)
            {
                return context.FarmSolutions.Where(m => m.JobId == jobId).Select(m => new InventoryRow<FarmSolution> { Key = m.Name, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name.StartsWith("Deploy", StringComparison.Ordinal) || property.Name == "Version";
            }
        }

        internal class SiteAdministrationApplicationFeature : InventoryTracker<WebApplicationFeature>
        {
            public SiteAdministrationApplicationFeature(CompareTracker trackerBase) : base(trackerBase, "Web Application Features") { }

            protected override IQueryable<InventoryRow<WebApplicationFeature>> Rows(SharePointContext context, int jobId)
            {
                return context.WebApplications.Where(m => m.JobId == jobId)
                    .SelectMany(w => w.Features.Select(m => new InventoryRow<WebApplicationFeature> { Key = w.Title + " / " + m.Name, Row = m }));
            }
        }

        internal class SiteAdministrationApplicationSoftware : InventoryTracker<Service>
        {
            public SiteAdministrationApplicationSoftware(CompareTracker trackerBase) : base(trackerBase, "Services") { }

            protected override IQueryable<InventoryRow<Service>> Rows(SharePointContext context, int jobId)
            {
                return context.Farms.Where(m => m.JobId == jobId)
                    .SelectMany(f => f.Services.Select(m => new InventoryRow<Service> { Key = m.Name, Row = m }));
            }
        }

        internal class SiteAdministrationApplicationPatch : InventoryTracker<Server>
        {
            public SiteAdministrationApplicationPatch(CompareTracker trackerBase) : base(trackerBase, "Servers") { }

            protected override IQueryable<InventoryRow<Server>> Rows(SharePointContext context, int jobId)
            {
                return context.Farms.Where(m => m.JobId == jobId)
                    .SelectMany(f => f.Servers.Select(m => new InventoryRow<Server> { Key = m.Name, Row = m }));
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name == "Version" || property.Name.Contains("Upgrade") || property.Name == "IsBackwardsCompatible";
            }
        }

        internal class SiteAdministrationApplicationWebPart : InventoryTracker<WebPart>
        {
            public SiteAdministrationApplicationWebPart(CompareTracker trackerBase) : base(trackerBase, "Web Parts") { }

            protected override IQueryable<InventoryRow<WebPart>> Rows(SharePointContext context, int jobId)
            {
                return context.WebParts.Where(m => m.JobId == jobId).Select(m => new InventoryRow<WebPart> { Key = m.SiteUrl + " / " + m.WebPartName, Row = m });
            }
        }

        internal class SiteAdministrationApplicationSetting : InventoryTracker<Web>
        {
            public SiteAdministrationApplicationSetting(CompareTracker trackerBase) : base(trackerBase, "Site Settings") { }

            protected override IQueryable<InventoryRow<Web>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Web> { Key = m.ServerRelativeUrl, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name.StartsWith("Allow", StringComparison.Ordinal);
            }
        }

        internal class SiteAdministrationApplicationControlTemplate : InventoryTracker<ListTemplate>
        {
            public SiteAdministrationApplicationControlTemplate(CompareTracker trackerBase) : base(trackerBase, "List Templates") { }

            protected override IQueryable<InventoryRow<ListTemplate>> Rows(SharePointContext context, int jobId)
            {
                return context.ListTemplates.Where(m => m.JobId == jobId).Select(m => new InventoryRow<ListTemplate> { Key = m.InternalName + " / " + m.Name, Row = m });
            }
        }

        internal class SiteAdministrationApplicationPageLayouts : InventoryTracker<SitePage>
        {
            public SiteAdministrationApplicationPageLayouts(CompareTracker trackerBase) : base(trackerBase, "Pages") { }

            protected override IQueryable<InventoryRow<SitePage>> Rows(SharePointContext context, int jobId)
            {
                return context.SitePages.Where(m => m.JobId == jobId).Select(m => new InventoryRow<SitePage> { Key = m.ServerRelativeUrl, Row = m });
            }
        }

        internal class SiteAdministrationApplicationMasterPage : InventoryTracker<Web>
        {
            public SiteAdministrationApplicationMasterPage(CompareTracker trackerBase) : base(trackerBase, "Master Pages") { }

            protected override IQueryable<InventoryRow<Web>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Web> { Key = m.ServerRelativeUrl, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name == "MasterUrl" || property.Name == "CustomMasterUrl";
            }
        }

        internal class SiteAdministrationApplicationTheme : InventoryTracker<Web>
        {
            public SiteAdministrationApplicationTheme(CompareTracker trackerBase) : base(trackerBase, "Themes") { }

            protected override IQueryable<InventoryRow<Web>> Rows(SharePointContext context, int jobId)
            {
                return context.Webs.Where(m => m.JobId == jobId).Select(m => new InventoryRow<Web> { Key = m.ServerRelativeUrl, Row = m });
            }

            protected override bool IsCompared(PropertyInfo property)
            {
                return property.Name.StartsWith("Theme", StringComparison.Ordinal) || property.Name == "AlternateCssUrl";
            }
        }
    }
}
