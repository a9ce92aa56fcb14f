/*
 * Builds an XML report describing one SharePoint site collection and writes it to the collector's
 * message stream. OnCollect finds the requesting user in the site and reopens the site under that
 * user's token. It then calls GeneralInformation, the web template and solution writers chosen by
 * the job options, and SiteQuota, in that order, each adding elements to the shared MessageWriter.
 * The currentSite field is shared between OnCollect and GeneralInformation, and OnCollect disposes
 * it once writing ends. Errors are logged and swallowed at several levels, so the report keeps
 * whatever was written before an error, and the writer is always flushed, closed and rewound.
 */
using System;
using System.Linq;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebPartPages;
using AgentCore;


namespace DataCollection
{
    /// <summary>
    /// Collects the site collection data
    /// </summary>
    class SiteCollectionDataCollector : DataCollectorBase
    {
        /// <summary>
        /// The job request supplies the site ID, the requesting user's ID, the job key written as
        /// JobId, and the option list that turns the optional sections on.
        /// </summary>
        private ReportRequestManager jobData;
        /// <summary>
        /// First holds the site opened only to look up the user, then the site reopened under that
        /// user's token. GeneralInformation assigns it again, and OnCollect's finally disposes
        /// whatever it refers to at the end.
        /// </summary>
        private SPSite currentSite;
        /// <summary>
        /// Set by OnCollect from the site's AllUsers list; its UserToken is what the second SPSite
        /// is opened with.
        /// </summary>
        private SPUser siteUser;
        /// <summary>
        /// The LCID from GetLocaleId that selects which web templates GetWebTemplates returns.
        /// </summary>
        private uint webTemplates;
        /// <summary>
        /// Updated for every template WebTemplateColection visits, so after the loop it refers to
        /// the last template enumerated.
        /// </summary>
        private SPWebTemplate spWebTemplate;
        private string SiteStartTime;
        /// <summary>
        /// Passes the SiteCollection scope name and the job to the base class, and keeps its own
        /// reference to the job for the collection methods.
        /// </summary>
        internal SiteCollectionDataCollector(ReportRequestManager jobData)
            : base("SiteCollection", jobData)
        {
            this.SiteStartTime = "";
            this.jobData = jobData;
        }
        #region Properties

        /// <summary>
        /// Every property in this region returns a fixed constant and reads nothing from the site,
        /// so the elements written from them carry the same value for every site collection.
        /// </summary>
        public bool archived
        {
            get { return false; }
        }

        public bool CanUpgrade
        {
            get { return false; }
        }

        public string CompatibilityLevel
        {
            get { return ""; }
        }

        public string ExpirationDate
        {
            get { return ""; }
        }

        public bool IsEvalSite
        {
            get { return false; }
        }

        public bool IsReadLocked
        {
            get { return false; }
        }

        public bool MaintenanceMode
        {
            get { return false; }
        }

        public bool NeedsUpgrade
        {
            get { return false; }
        }

        public string OutgoingEmailAddress
        {
            get { return ""; }
        }

        public string SchemaVersion
        {
            get { return ""; }
        }

        public bool ShareByEmailEnabled
        {
            get { return false; }
        }

        public bool ShareByLinkEnabled
        {
            get { return false; }
        }

        public Guid SourceSiteId
        {
            get { return new Guid(); }
        }

        public bool Upgrading
        {
            get { return false; }
        }

        //web template
        public string CompatibilityLevelWebTemplate
        {
            // Read by WebTemplateColection for each template, so every template entry gets the
            // same CompatibilityLevel text.
            get { return ""; }
        }

        public bool IsFarmWideTemplate
        {
            // Written as IsFarmWideTemplate for each template; the value does not depend on the
            // template being written.
            get { return false; }
        }

        public string UserLicensingId
        {
            // Written as UserLicensingId inside each template entry.
            get { return ""; }
        }

      #endregion



        /// <summary>
        /// Collect the required site collection information
        /// </summary>
        /// <returns>returns true</returns>
        protected override bool OnCollect()
        {
            // Any exception from here to the end of the try is logged below and not rethrown.
            // OnCollect returns true either way, so callers see failures only through the error
            // log.
            try
            {
                // This first SPSite is opened only to look up the user. The using block disposes
                // it before the site is reopened under that user's token.
                using (currentSite = new SPSite(jobData.sSiteID))
                {
                    using (SPWeb curWeb = currentSite.OpenWeb())
                    {
                        // lngSiteUserID goes through Convert.ToInt32, then GetByID on the root
                        // web's AllUsers. If either throws, no XML has been written yet, and the
                        // finally block closes an empty writer.
                        siteUser = curWeb.AllUsers.GetByID(Convert.ToInt32(jobData.lngSiteUserID));
                    }
                }
                // cleanup current site and initialize using the siteuser as authorization
                // this is needed to avoid site collection administrators loaded with permission
                // exceptions not picked up be the collectors
                currentSite = new SPSite(jobData.sSiteID, siteUser.UserToken);

                // Output shape: Data holds a Scope element and a SiteCollection element.
                // SiteCollection holds the general fields, then the optional CustomWebTemplates
                // and Solutions, then Quota.
                MessageWriter.WriteStartElement("Data");

                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "SiteCollection");
                MessageWriter.WriteStartElement("SiteCollection");

                // GeneralInformation catches its own errors and its result is not checked. The
                // template, solution and quota sections are still attempted after a failure there.
                GeneralInformation(currentSite);
                // Runs when the job options contain either Full or WebTemplates. With neither, the
                // report has no CustomWebTemplates element at all.
                if (jobData.oJobOptions.Contains("Full") || jobData.oJobOptions.Contains("WebTemplates"))
                {

                    // Templates are requested for the server's global language LCID. If reading it
                    // fails, GetLocaleId yields 0 and that value is passed to GetWebTemplates as
                    // is.
                    webTemplates = GetLocaleId();
                    SPWebTemplateCollection sPWebTemplateCollection = currentSite.GetWebTemplates(webTemplates);
                    WebTemplateColection(sPWebTemplateCollection);

                }
                // Same rule as the template block, keyed on Full or SiteSolutions; it writes the
                // site collection's user solutions.
                if (jobData.oJobOptions.Contains("Full") || jobData.oJobOptions.Contains("SiteSolutions"))
                {

                    SPUserSolutionCollection spUserSolutionCollection = currentSite.Solutions;
                    SolutionCollection(spUserSolutionCollection);
                }
                // Quota is written whatever the options are, after the optional sections, so it is
                // the last child of SiteCollection when it is reached.
                SPQuota cSPQuota = currentSite.Quota;
                SiteQuota(cSPQuota);

                // Ends SiteCollection only; Data is still open here and is left to the writer's
                // Close in the finally block. If an exception skips this line, SiteCollection is
                // left open as well.
                MessageWriter.WriteEndElement();

            }
            catch (Exception ex)
            {

                // Logs the exception message under the collector's name with a context label.
                // Elements written before the failure stay in the stream.
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting SiteCollection data", new string[] { ex.Message });

            }
            finally
            {
                // In the normal path this is the user-token site. GeneralInformation set the field
                // to that same object, so disposing it once here covers both.
                if (currentSite != null)
                {
                    currentSite.Dispose();
                }

                // Flush, Close and the rewind run even after a failure, so MessageStream holds
                // whatever XML was produced up to that point.
                MessageWriter.Flush();
                MessageWriter.Close();
                // Rewinding lets the next reader of MessageStream start at the first byte instead
                // of at the end position left by writing.
                Streams.MessageStream.Position = 0;

            }
            return true;
        }
        /// <summary>
        /// Collect the required site collection (top level site) information
        /// </summary>
        /// <param name="sPSite"></param>
        /// <returns></returns>
        private bool GeneralInformation(SPSite sPSite)
        {
            // ret becomes true only when every element below is written without an unguarded
            // exception. A null site returns false with nothing written.
            bool ret = false;
            if (sPSite != null)
            {
                try
                {
                    // This points the shared field at the site passed in. OnCollect reads the
                    // same object afterwards and disposes it.
                    currentSite = sPSite;
                    // JobId ties the report back to the request through the job key.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "JobId", jobData.sJobKey);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Id", sPSite.ID.ToString());

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowDesigner", sPSite.AllowDesigner);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowMasterPageEditing", sPSite.AllowMasterPageEditing);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowRevertFromTemplate", sPSite.AllowRevertFromTemplate);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowRssFeeds", sPSite.AllowRssFeeds);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowUnsafeUpdates", sPSite.AllowUnsafeUpdates);

                    // AllWebs, ConfirmUsage and Owner each have their own guard. On failure the
                    // element is still written, with the exception message as text instead of a
                    // count, flag or user, so the element list stays complete.
                    try
                    {
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "AllWebs", sPSite.AllWebs.Count);
                    }
                    catch (Exception fobjException)
                    {
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "AllWebs", fobjException.Message);
                    }

                    // Archived and the other property-backed elements below come from the constant
                    // getters in the Properties region, not from sPSite.
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Archived", archived);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "AuditLogTrimmingCallout", sPSite.AuditLogTrimmingCallout);
                    XmlWriterExtensions.WriteElement<int>(MessageWriter, "AuditLogTrimmingRetention", sPSite.AuditLogTrimmingRetention);
                    XmlWriterExtensions.WriteElement<double>(MessageWriter, "AverageResourceUsage", sPSite.AverageResourceUsage);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "BrowserDocumentsEnabled", sPSite.BrowserDocumentsEnabled);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "CanUpgrade", CanUpgrade);
                    // ContentDatabase.Name is read without its own guard. An exception here, as
                    // from any unguarded read, jumps to the catch, drops every later element and
                    // leaves ret false.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "ContentDataBase", sPSite.ContentDatabase.Name);
                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "CertificationDate", sPSite.CertificationDate);
                    try
                    {
                        // ConfirmUsage is a method call on the site rather than a property read,
                        // and its Boolean result is what gets written.
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ConfirmUsage", sPSite.ConfirmUsage());
                    }
                    catch (Exception fobjException)
                    {
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ConfirmUsage", fobjException.Message);
                    }

                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "CompatibilityLevel", CompatibilityLevel);
                    XmlWriterExtensions.WriteElement<double>(MessageWriter, "CurrentResourceUsage", sPSite.CurrentResourceUsage);

                    XmlWriterExtensions.WriteElement<short>(MessageWriter, "DeadWebNotificationCount", sPSite.DeadWebNotificationCount);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "ExpirationDate", ExpirationDate);

                    // Several element names here differ from the SharePoint member they hold, such
                    // as HostHeader for HostHeaderIsSiteName and LockIssues for LockIssue.
                    // Consumers must match on these exact spellings.
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "HostHeader", sPSite.HostHeaderIsSiteName);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "HostName", sPSite.HostName);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowAnonomous", sPSite.IISAllowsAnonymous);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Impersonating", sPSite.Impersonating);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "EvalSite", IsEvalSite);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ReadLocked", IsReadLocked);

                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastContentModifiedDate", sPSite.LastContentModifiedDate);
                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastSecurityModified", sPSite.LastSecurityModifiedDate);

                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "LockIssues", sPSite.LockIssue);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "MaintainanceMode", MaintenanceMode);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "NeedsUpgrade", NeedsUpgrade);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "OutGoingEmailAddress", OutgoingEmailAddress);

                    try
                    {
                        // Owner is passed as an SPUser to the generic WriteElement, so how the
                        // user is rendered depends on that extension.
                        XmlWriterExtensions.WriteElement<SPUser>(MessageWriter, "Owner", sPSite.Owner);
                    }
                    catch (Exception fobjException)
                    {
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Owner", fobjException.Message);
                    }

                    XmlWriterExtensions.WriteElement<int>(MessageWriter, "Port", sPSite.Port);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "PortalName", sPSite.PortalName);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ReadOnly", sPSite.ReadOnly);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ResourceQuotaExceeded", sPSite.ResourceQuotaExceeded);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ResouecQuotaExceededNotificationSent", sPSite.ResourceQuotaExceededNotificationSent);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ResourceQuotaWarningNotificationSent", sPSite.ResourceQuotaWarningNotificationSent);

                    // SchemaVersion is already a string, so ToString returns the same text.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "SchemaVersion", SchemaVersion.ToString());
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "ServerRelativeURL", sPSite.ServerRelativeUrl);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "ShareByEmailEnabled", ShareByEmailEnabled);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "SharebyLinkEnabled", ShareByLinkEnabled);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "SourceSiteId", SourceSiteId.ToString());

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "SyndicationEnabled", sPSite.SyndicationEnabled);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "TrimAuditLog", sPSite.TrimAuditLog);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Upgrading", Upgrading);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "url", sPSite.Url);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "UserCodeEnabled", sPSite.UserCodeEnabled);
                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "UserDefinedWorkFlowEnabled", sPSite.UserDefinedWorkflowsEnabled);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "WarningNotificationSent", sPSite.WarningNotificationSent);
                    // The element named WebapplicationName holds the web application's Id Guid,
                    // not a name.
                    XmlWriterExtensions.WriteElement<Guid>(MessageWriter, "WebapplicationName", sPSite.WebApplication.Id);

                    XmlWriterExtensions.WriteElement<bool>(MessageWriter, "WriteLocked", sPSite.WriteLocked);
                    // Zone is written as the enum member name produced by ToString.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Zone", sPSite.Zone.ToString());

                    // These five elements are written with empty text, so every report carries
                    // them whatever the site holds.
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Bandwidth", "");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "DiscussionStorage", "");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Hits", "");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Storage", "");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Visits", "");
                    ret = true;
                }
                catch (Exception ex)
                {
                    // Logs the failure. Elements already written stay in the output, and OnCollect
                    // goes on to the next section.
                    ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting General information", new string[] { ex.Message });
                }
            }
            return ret;
        }


        /// <summary>
        /// Collect ListTemplates Information
        /// </summary>
        /// <param name="Collection"></param>
        private bool ListTemplateColection(SPListTemplateCollection Collection)
        {
            // Writes a CustomListTemplates element with one Listtemplate child for each template
            // in the collection, using the same two-level try/finally layout as the other
            // collection writers.
            try
            {
                MessageWriter.WriteStartElement("CustomListTemplates");
                foreach (SPListTemplate item in Collection)
                {
                    // The per-item try/finally ends each Listtemplate even when a property read
                    // throws midway. A partial entry stays in the output, and the nesting remains
                    // balanced for the next item.
                    try
                    {
                        MessageWriter.WriteStartElement("Listtemplate");
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowFolderCreation", item.AllowsFolderCreation);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "BaseType", item.BaseType.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "CategoryType", item.CategoryType.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", item.Description);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DocumentTemplate", item.DocumentTemplate);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "EditPage", item.EditPage);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "FeatureID", item.FeatureId.ToString());
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Hidden", item.Hidden);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ImageUrl", item.ImageUrl);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "InternalName", item.InternalName);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsCustomTemplate", item.IsCustomTemplate);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", item.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "NewPage", item.NewPage);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "OnQuickLaunch", item.OnQuickLaunch);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Type", item.Type.ToString());
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Unique", item.Unique);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting ListTemplates ", new string[] { ex.Message });
                    }
                    finally { MessageWriter.WriteEndElement(); }
                }
            }
            catch (Exception ex)
            {

                // Reached if enumerating the collection itself fails; the finally below still ends
                // CustomListTemplates.
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Enumerating CustomListTemplates ", new string[] { ex.Message });
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            // Returns true on every path; errors show up only in the log.
            return true;
        }

        /// <summary>
        /// Collects WebTemplates Information
        /// </summary>
        /// <param name="Collection"></param>
        /// 

        private bool WebTemplateColection(SPWebTemplateCollection Collection)
        {
            // Writes a CustomWebTemplates element with one WebTemplates child for each template. A
            // failing item logs and moves on, and a failing enumeration logs and stops.
            try
            {
                int i = 0;
                MessageWriter.WriteStartElement("CustomWebTemplates");
                foreach (SPWebTemplate item in Collection)
                {
                    try
                    {
                        // Stored in the shared field before anything is written for this template.
                        spWebTemplate = item;
                        MessageWriter.WriteStartElement("WebTemplates");

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "AllowGlobalFeaturesAssociation", item.AllowGlobalFeatureAssociations);
                        // CompatibilityLevel, IsFarmWideTemplate and UserLicensingId come from
                        // constant getters, so they are identical in every template entry.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "CompatibilityLevel", CompatibilityLevelWebTemplate);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Description", item.Description);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DisplayCategory", item.DisplayCategory);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "FileterCategory", item.DisplayCategory);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "ID", item.ID);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ImageUrl", item.ImageUrl);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsCustomTemplate", item.IsCustomTemplate);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsFarmWideTemplate", IsFarmWideTemplate);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsHidden", item.IsHidden);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IsRootWebonly", item.IsRootWebOnly);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IssubwebOnly", item.IsSubWebOnly);
                        // Lcid is written as the template's own uint value.
                        XmlWriterExtensions.WriteElement<uint>(MessageWriter, "LCID", item.Lcid);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", item.Name);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "SupportsMultipleUI", item.SupportsMultilingualUI);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Title", item.Title);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "UserLicensingId", UserLicensingId);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "VisibilityFeatureDependencyId", item.VisibilityFeatureDependencyId.ToString());
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting WebTemplates", new string[] { ex.Message });
                    }
                    finally
                    {
                        // Ends this WebTemplates element whether or not a property read failed,
                        // keeping the XML nesting balanced for the next template.
                        MessageWriter.WriteEndElement();
                        i++;

                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Enumerating WebTemplates", new string[] { ex.Message });
            }
            finally
            {
                // Ends CustomWebTemplates even when enumeration throws partway, so OnCollect can
                // go on writing sibling sections.
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        /// Collect Solution collection
        /// </summary>
        /// <param name="Collection"></param>

        private bool SolutionCollection(SPUserSolutionCollection Collection)
        {
            // Writes a Solutions element with one Solution child for each item, guarded per item
            // and around the whole loop like the template writer.
            try
            {
                MessageWriter.WriteStartElement("Solutions");
                int i = 0;
                foreach (SPSolution item in Collection)
                {
                    try
                    {
                        MessageWriter.WriteStartElement("Solution");
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "Deployed", item.Deployed);
                        // DeployedServers is reduced to its Count, so only the number of servers
                        // appears.
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "DeployedServers", item.DeployedServers.Count);

                        // DeployedWebApplications and LanguagePacks are collections written
                        // through ToString, so their text is whatever ToString gives for those
                        // collection types.
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DeployedWebapplications", item.DeployedWebApplications.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "DeploymentState", item.DeploymentState.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "displayName", item.DisplayName);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Id", item.Id.ToString());

                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "IswebpartPackage", item.IsWebPartPackage);
                        XmlWriterExtensions.WriteElement<bool>(MessageWriter, "JobExist", item.JobExists);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "jobstatus", item.JobStatus.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "LanguagePacks", item.LanguagePacks.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "LastoperationDetails", item.LastOperationDetails);
                        XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastOperationEndTime", item.LastOperationEndTime);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "LastOperationResult", item.LastOperationResult.ToString());

                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", item.Name);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "SolutionId", item.SolutionId.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "Status", item.Status.ToString());
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "typeName", item.TypeName);
                        // Version is written as a long with the generic WriteElement.
                        XmlWriterExtensions.WriteElement<long>(MessageWriter, "Version", item.Version);


                    }
                    catch (Exception ex)
                    {
                        // A failing property read logs here, and the finally ends the Solution
                        // element, so later solutions are still written.
                        ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting SolutionCollection data", new string[] { ex.Message });
                    }
                    finally
                    {
                        MessageWriter.WriteEndElement();
                        i++;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Enumerating SolutionCollection", new string[] { ex.Message });
            }
            finally
            {
                // Ends Solutions whether the loop completed or the enumeration itself threw.
                MessageWriter.WriteEndElement();
            }
            return true;
        }

        /// <summary>
        ///Collects Quota Information
        /// </summary>
        /// <param name="Collection"></param>

        private bool SiteQuota(SPQuota Collection)
        {
            // Writes one Quota element with the quota's limits. If a read throws, the catch logs
            // it, and the finally still ends Quota, keeping the values written before the failure.
            try
            {
                MessageWriter.WriteStartElement("Quota");

                XmlWriterExtensions.WriteElement<int>(MessageWriter, "InvitedUserMaximumLevel", Collection.InvitedUserMaximumLevel);
                XmlWriterExtensions.WriteElement<ushort>(MessageWriter, "quotaId", Collection.QuotaID);
                // Storage levels are written as longs, while the user-code levels below are
                // doubles, matching the quota's own member types.
                XmlWriterExtensions.WriteElement<long>(MessageWriter, "StorageMaximumLevel", Collection.StorageMaximumLevel);
                XmlWriterExtensions.WriteElement<long>(MessageWriter, "StorageLevelWarning", Collection.StorageWarningLevel);
                XmlWriterExtensions.WriteElement<double>(MessageWriter, "UserCodeMaximumLevel", Collection.UserCodeMaximumLevel);
                XmlWriterExtensions.WriteElement<double>(MessageWriter, "UserCodeWarningLevel", Collection.UserCodeWarningLevel);

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "Collecting Quota data", new string[] { ex.Message });
            }
            finally
            {
                MessageWriter.WriteEndElement();
            }
            return true;
        }
        /// <summary>
        /// Gets SharePoint Locale ID
        /// </summary>
        /// <returns></returns>
        internal uint GetLocaleId()
        {
            // Starts at 0, so a failed read returns 0 instead of throwing to the caller.
            int SharePointLCID = 0;
            try
            {
                // GlobalServerLanguage gives the server's installed language. For example, an LCID
                // of 1033 is returned as 1033u.
                SharePointLCID = SPRegionalSettings.GlobalServerLanguage.LCID;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Logger().TraceException("SiteCollectionDataCollector", "GetSharePointLocaleID", new string[] { ex.Message });
            }
            // Convert.ToUInt32 turns the int LCID into the uint that GetWebTemplates takes.
            return Convert.ToUInt32(SharePointLCID);
        }
    }
}
