/*
 * Writes an XML report about one SharePoint site collection. OnCollect opens the site from ft.bd
 * and finds the user whose ID is in ft.be. It then reopens the site under that user's token, so
 * every later read runs as that user. It writes a Data element holding a Scope value and a
 * SiteCollection element: CollectSiteInformation fills in the general fields, ft.ba decides
 * whether web-template and solution lists follow, and a Quota element always comes last. The site
 * and webTemplate fields are shared state, because the wrapper properties read whichever object
 * those fields hold at that moment. Failures are logged through ErrorLogger and never stop
 * OnCollect from returning true, and after every run the writer is flushed and closed and
 * MessageLog.MessageStream is rewound to position 0.
 */
using System;
using Microsoft.SharePoint;
using ReportCollection;

namespace Collectors
{
    /// <summary>
    /// Collector passed to the base under the name "SiteCollection". All of its work happens in one
    /// OnCollect call, which drives the private Collect methods in a fixed order over a single
    /// XmlWriter2.
    /// </summary>
    internal class SiteCollectionDataCollector2 : CollectorBase
    {
        /// <summary>
        /// Site collection currently being reported. OnCollect points it first at the site opened
        /// from ft.bd and then at the user-token site, and the SiteProperty wrappers read from it.
        /// OnCollect's finally disposes whatever it holds when the run ends.
        /// </summary>
        private Microsoft.SharePoint.SPSite site;
        /// <summary>
        /// User resolved by ID from ft.be while the first site is open. Its UserToken is what the
        /// second SPSite is opened with.
        /// </summary>
        private Microsoft.SharePoint.SPUser siteUser;
        /// <summary>
        /// Template currently being written. CollectWebTemplates sets it on each loop pass so the
        /// WebTemplate Properties read that template's values.
        /// </summary>
        private Microsoft.SharePoint.SPWebTemplate webTemplate;
        /// <summary>
        /// LCID from GetGlobalLocaleId, kept after OnCollect uses it to request web templates. It
        /// is 0 when the lookup failed.
        /// </summary>
        private uint localeId;

        private d.ProgressStatus progressStatus;
        /// <summary>
        /// Set to an empty string by the constructor; nothing in this class changes it afterward.
        /// </summary>
        public string SiteStartTime;

        internal SiteCollectionDataCollector2(ReportRequestManager s)
            : base("SiteCollection", s)
        {
            SiteStartTime = "";
            // OnCollect reads its connection, user and filter values from ft, so it must hold the
            // request manager before collection starts.
            ft = s;
        }

        #region SiteProperty
        /// <summary>
        /// Pass-through reads of the site field. Each throws NullReferenceException if site is
        /// null, so they only work during a collection pass after OnCollect has opened the site.
        /// </summary>
        public bool archived { get { return site.Archived; }}
        public bool CanUpgrade { get { return site.CanUpgrade; }}
        public int CompatibilityLevel { get { return site.CompatibilityLevel; }}
        public DateTime ExpirationDate { get { return site.ExpirationDate; }}
        public bool IsEvalSite { get { return site.IsEvalSite; }}
        public bool IsReadLocked { get { return site.IsReadLocked; }}
        public bool MaintenanceMode { get { return site.MaintenanceMode; } }
        public bool NeedsUpgrade { get { return site.NeedsUpgrade; } }
        public string OutgoingEmailAddress { get { return site.OutgoingEmailAddress; } }
        public Version SchemaVersion { get { return site.SchemaVersion; } }
        public bool ShareByEmailEnabled { get { return site.ShareByEmailEnabled; } }
        public bool ShareByLinkEnabled { get { return site.ShareByLinkEnabled; } }
        public Guid SourceSiteId { get { return site.SourceSiteId; } }
        public bool Upgrading { get { return site.Upgrading; } }
        #endregion

        #region WebTemplate Properties

        /// <summary>
        /// Pass-throughs to webTemplate. CollectWebTemplates assigns it before writing, and reading
        /// these with no template assigned throws.
        /// </summary>
        public int CompatibilityLevelWebTemplate { get { return webTemplate.CompatibilityLevel; } }
       public bool IsFarmWideTemplate { get { return webTemplate.IsFarmWideTemplate; } }
       public string UserLicensingId { get { return webTemplate.UserLicensingId; } }
       #endregion

        /// <summary>
        /// Produces the whole report in one pass: resolve the user, reopen the site as that user,
        /// write the sections, then clean up in the finally. The order of the Collect calls is the
        /// order of the elements in the output.
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                // The first SPSite is opened only long enough to resolve the user. The using
                // blocks dispose both it and its web before the second site is opened.
                using (Microsoft.SharePoint.SPSite adminSite = new Microsoft.SharePoint.SPSite(ft.bd))
                {
                    site = adminSite;
                    using (Microsoft.SharePoint.SPWeb web = adminSite.OpenWeb())
                    {
                        // ft.be goes through Convert.ToInt32, so a non-numeric value throws
                        // FormatException. The outer catch logs it, and no XML has been written at
                        // that point.
                        siteUser = web.AllUsers.GetByID(Convert.ToInt32(ft.be));
                    }
                }
                // Reopening with siteUser.UserToken makes every read below run with that user's
                // permissions. Properties the user cannot read throw, and the writer methods'
                // catch blocks handle them.
                site = new SPSite(ft.bd, siteUser.UserToken); 
                // Data opens first, then the Scope value, then the SiteCollection element that
                // every Collect method below writes into.
                XmlWriter2.WriteStartElement("Data");
                XmlWriterHelper.WriteElement<string>(XmlWriter2, "Scope", "SiteCollection");
                XmlWriter2.WriteStartElement("SiteCollection");                
                // Collection continues whatever CollectSiteInformation returns. If it fails
                // partway, the fields already written stay in the output and the template and
                // solution sections still follow.
                CollectSiteInformation(site);                
                // Example: if ft.ba contains "SiteSolutions" but neither "Full" nor
                // "WebTemplates", this block is skipped and only the solutions and quota sections
                // follow.
                if (ft.ba.Contains("Full") || ft.ba.Contains("WebTemplates"))
                {
                    // The locale is fetched first because GetWebTemplates returns templates for
                    // one LCID. When GetGlobalLocaleId fails it yields 0, and 0 is what is
                    // requested.
                    localeId = GetGlobalLocaleId();
                    SPWebTemplateCollection webTemplates = site.GetWebTemplates(Convert.ToUInt32(localeId));
                    CollectWebTemplates(webTemplates);
                }
                if (ft.ba.Contains("Full") || ft.ba.Contains("SiteSolutions"))
                {
                    // Solutions are read through the user-token site, so only what that user may
                    // see is listed.
                    SPUserSolutionCollection solutions = site.Solutions;
                    CollectSolutions(solutions);
                }                
                {
                    // The quota section has no filter, so it is written on every run that reaches
                    // this point. The WriteEndElement after it closes SiteCollection, not Quota,
                    // which CollectQuota closes itself.
                    Microsoft.SharePoint.Administration.SPQuota quota = site.Quota;                
                    CollectQuota(quota);
                    XmlWriter2.WriteEndElement();
                }
                
            }
            catch (Exception e)
            {
                // Any exception that escapes the steps above lands here, so the output ends at the
                // last element written before the failure. The method still returns true.
                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting SiteCollection data", new string[] { e.Message });
            }
            finally
            {
                // On a normal run site holds the user-token site here, and disposing it releases
                // the SharePoint resources it opened.
                if (site != null)
                {
                    site.Dispose();
                }
                // Flush and Close run even after a failure, so the XML written so far is pushed
                // out. Setting MessageStream's Position to 0 lets the stream be read from its
                // start afterwards.
                XmlWriter2.Flush();
                XmlWriter2.Close();
                MessageLog.MessageStream.Position = 0;
            }
            // Callers cannot tell success from failure by this value; errors show only in the
            // error log.
            return true;
        }
        /// <summary>
        /// Writes the general site-collection fields into the open SiteCollection element. It
        /// returns true only when every field was written. It leaves the site it was given open;
        /// OnCollect disposes it. A null site writes nothing and returns false.
        /// </summary>
        private bool CollectSiteInformation(Microsoft.SharePoint.SPSite s)
        {
            bool collected = false;
            if (s != null)
            {
                try
                {
                    // Assigning site makes the SiteProperty wrappers used below (archived,
                    // SchemaVersion, ShareByEmailEnabled and others) read the same object as s.
                    site = s;
                    XmlWriterHelper.WriteElement<String>(XmlWriter2, "JobId", ft.bb);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Id", s.ID.ToString());
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowDesigner", s.AllowDesigner);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowMasterPageEditing", s.AllowMasterPageEditing);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowRevertFromTemplate", s.AllowRevertFromTemplate);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowRssFeeds", s.AllowRssFeeds);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowUnsafeUpdates", s.AllowUnsafeUpdates);
                    // AllWebs, ConfirmUsage and Owner each have their own try. If one fails, the
                    // exception message becomes that element's text and the remaining fields are
                    // still written.
                    try
                    {
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "AllWebs", s.AllWebs.Count);
                    }
                    catch (Exception e)
                    {
                        XmlWriterHelper.WriteElement<String>(XmlWriter2, "AllWebs", e.Message);                       
                    }
                    // A failure in any field without its own try jumps to the outer catch. That
                    // skips every later field and leaves collected false, while the elements
                    // already written stay in SiteCollection.
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Archived", this.archived);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "AuditLogTrimmingCallout", s.AuditLogTrimmingCallout);
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "AuditLogTrimmingRetention", s.AuditLogTrimmingRetention);
                    XmlWriterHelper.WriteElement<double>(XmlWriter2, "AverageResourceUsage", (Double)s.AverageResourceUsage);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "BrowserDocumentsEnabled", (Boolean)s.BrowserDocumentsEnabled);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "CanUpgrade", (Boolean)s.CanUpgrade);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ContentDataBase", (String)s.ContentDatabase.Name);
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "CertificationDate", (DateTime)s.CertificationDate);
                    try
                    {
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ConfirmUsage", (Boolean)s.ConfirmUsage());
                    }
                    catch (Exception e)
                    {
                        XmlWriterHelper.WriteElement<String>(XmlWriter2, "ConfirmUsage", e.Message);
                    }
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "CompatibilityLevel", (int)s.CompatibilityLevel);
                    XmlWriterHelper.WriteElement<double>(XmlWriter2, "CurrentResourceUsage", (Double)s.CurrentResourceUsage);
                    XmlWriterHelper.WriteElement<Int16>(XmlWriter2, "DeadWebNotificationCount", (Int16)s.DeadWebNotificationCount);
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "ExpirationDate", (DateTime)s.ExpirationDate);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "HostHeader", (Boolean)s.HostHeaderIsSiteName);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "HostName", (String)s.HostName);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowAnonomous", (Boolean)s.IISAllowsAnonymous);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Impersonating", (Boolean)s.Impersonating);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "EvalSite", (Boolean)s.IsEvalSite);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ReadLocked", (Boolean)s.IsReadLocked);
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LastContentModifiedDate", (DateTime)s.LastContentModifiedDate);
                    XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LastSecurityModified", (DateTime)s.LastSecurityModifiedDate);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "LockIssues", (String)s.LockIssue);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "MaintainanceMode", (Boolean)s.MaintenanceMode);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "NeedsUpgrade", (Boolean)s.NeedsUpgrade);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "OutGoingEmailAddress", (String)s.OutgoingEmailAddress);
                    try
                    {
                        XmlWriterHelper.WriteElement<SPUser>(XmlWriter2, "Owner", (SPUser)s.Owner);
                    }
                    catch (Exception e)
                    {
                        XmlWriterHelper.WriteElement<String>(XmlWriter2, "Owner", e.Message);
                    }
                    XmlWriterHelper.WriteElement<int>(XmlWriter2, "Port", (int)s.Port);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "PortalName", (String)s.PortalName);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ReadOnly", (Boolean)s.ReadOnly);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ResourceQuotaExceeded", (Boolean)s.ResourceQuotaExceeded);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ResouecQuotaExceededNotificationSent", (Boolean)s.ResourceQuotaExceededNotificationSent);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ResourceQuotaWarningNotificationSent", (Boolean)s.ResourceQuotaWarningNotificationSent);
                    // SchemaVersion and SourceSiteId are written as strings via ToString, read
                    // through the wrapper properties over the site field.
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "SchemaVersion", (String)this.SchemaVersion.ToString());
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "ServerRelativeURL", (String)s.ServerRelativeUrl);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "ShareByEmailEnabled", (Boolean)this.ShareByEmailEnabled);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "SharebyLinkEnabled", (Boolean)this.ShareByLinkEnabled);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "SourceSiteId", (String)this.SourceSiteId.ToString());
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "SyndicationEnabled", (Boolean)s.SyndicationEnabled);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "TrimAuditLog", (Boolean)s.TrimAuditLog);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Upgrading", (Boolean)this.Upgrading);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "url", (String)s.Url);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "UserCodeEnabled", (Boolean)s.UserCodeEnabled);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "UserDefinedWorkFlowEnabled", (Boolean)s.UserDefinedWorkflowsEnabled);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "WarningNotificationSent", (Boolean)s.WarningNotificationSent);
                    XmlWriterHelper.WriteElement<Guid>(XmlWriter2, "WebapplicationName", (Guid)s.WebApplication.Id);
                    XmlWriterHelper.WriteElement<bool>(XmlWriter2, "WriteLocked", (Boolean)s.WriteLocked);
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Zone", s.Zone.ToString());
                    // These five elements are always written with empty strings; no site value is
                    // read for them.
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Bandwidth", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "DiscussionStorage", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Hits", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Storage", "");
                    XmlWriterHelper.WriteElement<string>(XmlWriter2, "Visits", "");
                    // Reached only when every write above succeeded.
                    collected = true;
                }
                catch (Exception e)
                {
                    // Logged under "Collecting General information", so a partial SiteCollection
                    // element can be matched to its log entry.
                    ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting General information", new string[] { e.Message });
                }
            }
            return collected;
        }
        /// <summary>
        /// Writes one Listtemplate element per template inside CustomListTemplates. The per-item
        /// finally pairs each Listtemplate start with its end even when a field write throws, so an
        /// item may hold only its first fields. An empty collection gives an empty container, and
        /// the method returns true in every case.
        /// </summary>
        private bool CollectListTemplates(Microsoft.SharePoint.SPListTemplateCollection s)
        {
            try
            {

                XmlWriter2.WriteStartElement("CustomListTemplates");
                foreach (SPListTemplate listTemplate in s)
                {
                    try
                    {
                        XmlWriter2.WriteStartElement("Listtemplate");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowFolderCreation", listTemplate.AllowsFolderCreation);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "BaseType", listTemplate.BaseType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "CategoryType", listTemplate.CategoryType.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", listTemplate.Description);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DocumentTemplate", listTemplate.DocumentTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "EditPage", listTemplate.EditPage);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "FeatureID", listTemplate.FeatureId.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Hidden", listTemplate.Hidden);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ImageUrl", listTemplate.ImageUrl);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "InternalName", listTemplate.InternalName);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsCustomTemplate", listTemplate.IsCustomTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", listTemplate.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "NewPage", listTemplate.NewPage);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "OnQuickLaunch", listTemplate.OnQuickLaunch);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Type", listTemplate.Type.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Unique", listTemplate.Unique);                        
                    }
                    catch (Exception e)
                    {
                        // An item failure is logged and the loop moves on to the next template.
                        ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting ListTemplates ", new string[] { e.Message });
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception e)
            {
                // Reached when enumeration itself throws; templates after that point are not
                // written.
                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Enumerating CustomListTemplates ", new string[] { e.Message });
            }
            finally
            {
                // Ends CustomListTemplates whether the loop finished or threw.
                XmlWriter2.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one WebTemplates element per template inside CustomWebTemplates, with the same
        /// per-item and container finally pairing as CollectListTemplates. An empty collection
        /// yields an empty CustomWebTemplates. Always returns true.
        /// </summary>
        private bool CollectWebTemplates(Microsoft.SharePoint.SPWebTemplateCollection s)
        {
            try
            {
                XmlWriter2.WriteStartElement("CustomWebTemplates");
                foreach (Microsoft.SharePoint.SPWebTemplate template in s)
                {
                    try
                    {
                        // Must be assigned before CompatibilityLevelWebTemplate,
                        // IsFarmWideTemplate and UserLicensingId are read below. Otherwise they
                        // would report the previous template, or throw on the first pass.
                        this.webTemplate = template;
                        XmlWriter2.WriteStartElement("WebTemplates");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "AllowGlobalFeaturesAssociation", template.AllowGlobalFeatureAssociations);
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "CompatibilityLevel", this.CompatibilityLevelWebTemplate);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Description", template.Description);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DisplayCategory", template.DisplayCategory);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "FileterCategory", template.DisplayCategory);
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "ID", template.ID);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "ImageUrl", template.ImageUrl);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsCustomTemplate", template.IsCustomTemplate);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsFarmWideTemplate", this.IsFarmWideTemplate);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsHidden", template.IsHidden);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IsRootWebonly", template.IsRootWebOnly);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IssubwebOnly", template.IsSubWebOnly);
                        XmlWriterHelper.WriteElement<uint>(XmlWriter2, "LCID", template.Lcid);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", template.Name);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "SupportsMultipleUI", template.SupportsMultilingualUI);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Title", template.Title);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "UserLicensingId", this.UserLicensingId);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "VisibilityFeatureDependencyId", template.VisibilityFeatureDependencyId.ToString());
                    }
                    catch (Exception e)
                    {
                        // A single template's failure is logged and the loop continues; that
                        // template's element is still closed by the finally below.
                        ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting WebTemplates", new string[] { e.Message });
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception e)
            {
                // Enumeration failure stops the loop; templates already written stay in the
                // output.
                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Enumerating WebTemplates", new string[] { e.Message });
            }
            finally
            {                
                XmlWriter2.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes one Solution element per entry inside Solutions, using the same start/end pairing
        /// in finally blocks as the template writers. Always returns true.
        /// </summary>
        private bool CollectSolutions(Microsoft.SharePoint.SPUserSolutionCollection s)
        {
            try
            {
                XmlWriter2.WriteStartElement("Solutions");
                // The foreach casts each entry to SPSolution. An entry that cannot be cast throws
                // InvalidCastException, which the outer catch logs, ending the loop.
                foreach (Microsoft.SharePoint.Administration.SPSolution solution in s)
                {
                    try
                    {
                        XmlWriter2.WriteStartElement("Solution");
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "Deployed", solution.Deployed);
                        // DeployedServers is written as a count, while DeployedWebApplications and
                        // LanguagePacks are written as the text their ToString returns.
                        XmlWriterHelper.WriteElement<int>(XmlWriter2, "DeployedServers", solution.DeployedServers.Count);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DeployedWebapplications", solution.DeployedWebApplications.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "DeploymentState", solution.DeploymentState.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "displayName", solution.DisplayName);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Id", solution.Id.ToString());
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "IswebpartPackage", solution.IsWebPartPackage);
                        XmlWriterHelper.WriteElement<bool>(XmlWriter2, "JobExist", solution.JobExists);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "jobstatus", solution.JobStatus.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "LanguagePacks", solution.LanguagePacks.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "LastoperationDetails", solution.LastOperationDetails);
                        XmlWriterHelper.WriteElement<DateTime>(XmlWriter2, "LastOperationEndTime", solution.LastOperationEndTime);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "LastOperationResult", solution.LastOperationResult.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Name", solution.Name);
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "SolutionId", solution.SolutionId.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "Status", solution.Status.ToString());
                        XmlWriterHelper.WriteElement<string>(XmlWriter2, "typeName", solution.TypeName);
                        XmlWriterHelper.WriteElement<long>(XmlWriter2, "Version", solution.Version);
                    }
                    catch (Exception e)
                    {
                        // Logged per solution; the next solution is still written.
                        ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting SolutionCollection data", new string[] { e.Message });
                    }
                    finally
                    {
                        XmlWriter2.WriteEndElement();
                    }
                }
            }
            catch (Exception e)
            {
                // Reached when enumerating the collection throws; remaining solutions are not
                // written.
                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Enumerating SolutionCollection", new string[] { e.Message });
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Writes a single Quota element with six numeric limits; the finally ends it even after a
        /// failed write. A null s throws on the first read, so an empty Quota element is written
        /// and the failure is logged. Always returns true.
        /// </summary>
        private bool CollectQuota(Microsoft.SharePoint.Administration.SPQuota s)
        {
            try
            {
                XmlWriter2.WriteStartElement("Quota");
                XmlWriterHelper.WriteElement<int>(XmlWriter2, "InvitedUserMaximumLevel", s.InvitedUserMaximumLevel);
                XmlWriterHelper.WriteElement<ushort>(XmlWriter2, "quotaId", s.QuotaID);
                XmlWriterHelper.WriteElement<long>(XmlWriter2, "StorageMaximumLevel", s.StorageMaximumLevel);
                XmlWriterHelper.WriteElement<long>(XmlWriter2, "StorageLevelWarning", s.StorageWarningLevel);
                XmlWriterHelper.WriteElement<double>(XmlWriter2, "UserCodeMaximumLevel", s.UserCodeMaximumLevel);
                XmlWriterHelper.WriteElement<double>(XmlWriter2, "UserCodeWarningLevel", s.UserCodeWarningLevel);
            }
            catch (Exception e)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "Collecting Quota data", new string[] { e.Message });
            }
            finally
            {
                XmlWriter2.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Reads the server's global language LCID. On any exception it logs and returns 0.
        /// Example: an LCID of 1033 comes back as 1033u, and a failed read comes back as 0u.
        /// </summary>
        internal uint GetGlobalLocaleId()
        {
            int num = 0;
            try
            {

                num = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception exception)
            {

                ErrorLogHost.ErrorLogger.Current().WriteEntry("SiteCollectionDataCollector", "GetSharePointLocaleID", new string[] { exception.Message });
            }
            // This conversion sits outside the try, so a negative int would make Convert.ToUInt32
            // throw OverflowException to the caller.
            return Convert.ToUInt32(num);
        }
    }
}
