/*
 * Builds a scheduled Excel export for one stored job and reports whether it finished without an
 * exception. The job row gives a name and type, which load the job's settings; the delivery
 * options there decide whether anything is exported, where the workbook goes, whether its name
 * gets a timestamp, and whether it is opened afterwards. The farm sheet is written first from a
 * transposed single-row query. The workbook is then read back, and each optional sheet it reports
 * is filled from its own query filtered by the job id. A running index, starting at 3, is passed
 * to each sheet written. The site scope picks the query shape for two sheets and which hyperlink
 * pass runs at the end.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Communication
{
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
    {
        /// <summary>
        /// Returns true when the whole run completes, including when the settings turn export off
        /// and nothing is written. Returns false only when an exception is caught and logged. Every
        /// database query, file write and sheet update is awaited or run in sequence on this one
        /// call, so the steps below happen strictly in the order written.
        /// </summary>
        public async Task<bool> scheduleExport(int jobId)
        {
            // One try block covers everything, so a failure at any step ends the run at that
            // point. Sheets already written stay in the file, and the method reports false.
            try
            {
                // The same connection string object is asked for its value again for the settings,
                // the farm query and the context, rather than being read once and reused.
                DBConnectionString conString = new DBConnectionString();
                // The context is created per call and is not disposed here. It is used only for
                // the single job lookup below.
                SharePointContext dc = new SharePointContext(conString.GetConnectionString());
                // ToList loads every job row into memory before Find runs, so the match on JobId
                // is done client-side. List.Find returns null when no job has this id. The next
                // line then throws a NullReferenceException, which the catch logs, and the method
                // returns false.
                Job job = dc.Jobs.ToList().Find(s => s.JobId == jobId);
                // The name and type are turned into strings because TaskSettings.CreateInstance
                // takes them as the key for loading this job's saved settings.
                var jobName = job.JobName.ToString();
                var jobType = job.JobType.ToString();

                // Every option used below is read from this settings object: the export switch,
                // timestamp tagging, source site scope, open-after-completion flag, export folder
                // and file name.
                TaskSettings oSettings = TaskSettings.CreateInstance(jobName, jobType);
                bool IsExport = oSettings.DeliveryOption.IsExportNeeded;
                bool TagTimeStamp = oSettings.DeliveryOption.TagTimeStamp;
                // The scope value drives two later choices. Scope 0 adds a farm or web-application
                // column to the Web Applications and Site Collections queries. In the switch near
                // the end, 0, 1 and 2 each select a different hyperlink pass, and any other value
                // runs none.
                int siteScope = oSettings.SourceSite.Scope;

                bool getShowFile = oSettings.DeliveryOption.OpenAfterCompletion;
                string xlExportPath = oSettings.DeliveryOption.ExportPath;
                string fileName = oSettings.DeliveryOption.FileName;
                // strQuery is reused for every sheet. Each block overwrites it before use, so a
                // query never carries over into another sheet.
                string strQuery = null;
                // inc is the running index given to each optional sheet. It starts at 3 and goes
                // up by one only after a sheet is actually updated, so the sheets written get
                // consecutive values. If Feature Definitions is absent and Servers is present,
                // Servers gets 3. Reordering the if blocks below changes which sheet gets which
                // value.
                int inc = 3;
                // When export is not needed, the whole block is skipped and the method still
                // returns true, so callers cannot tell a skipped export from a completed one by
                // the result.
                if (IsExport == true)
                {
                    string excelFileName;
                    string exportGetDirectory;
                    // Without timestamp tagging, the configured file name is used exactly as
                    // given, with no extension added. The path is the export folder, a backslash
                    // and that name.
                    if (TagTimeStamp == false)
                    {
                        excelFileName = fileName;
                        exportGetDirectory = Convert.ToString(xlExportPath) + "\\" + excelFileName;
                    }
                    else
                    {
                        // With tagging, the base name is cut at the first dot and ".xlsx" is
                        // always appended, so any original extension is replaced. For example,
                        // "Report.v2.xls" splits into Report, v2 and xls. Only "Report" is kept,
                        // giving Report followed by the stamp and then ".xlsx".
                        if (fileName.Contains('.'))
                        {
                            string[] fileWithoutExtension = fileName.Split('.');
                            string fileWithoutExtensionName = fileWithoutExtension[0];
                            // The format yields a 15-character stamp: eight date digits, a literal
                            // T and six time digits from local time. Runs in different seconds get
                            // different names, but two runs in the same second produce the same
                            // path.
                            excelFileName = fileWithoutExtensionName + DateTime.Now.ToString("yyyyMMddTHHmmss") + ".xlsx";
                            exportGetDirectory = Convert.ToString(xlExportPath) + "\\" + excelFileName;
                        }
                        else
                        {
                            // A name with no dot keeps all its characters and gets the stamp and
                            // ".xlsx" appended.
                            excelFileName = fileName + DateTime.Now.ToString("yyyyMMddTHHmmss") + ".xlsx";
                            exportGetDirectory = Convert.ToString(xlExportPath) + "\\" + excelFileName;
                        }

                    }

                    // The settings carry the connection string, the full output path, the job id
                    // and the scope. The exporter's later calls, such as the sheet updates and
                    // hyperlink passes, take no path argument and depend on what is stored here.
                    XlsxExportSettings oReportSettings = new XlsxExportSettings(conString.GetConnectionString(), exportGetDirectory, jobId, siteScope);

                    // This one exporter instance is used for every remaining step, so the farm
                    // report and all optional sheets go through the same object and target the
                    // same output path.
                    XlsxFileExporter objXlsxFileExporter = new XlsxFileExporter(oReportSettings);
                    #region Farm config

                    // The farm sheet always runs when exporting. It selects a fixed set of farm
                    // columns for this job. Status and Version are bracket-quoted as identifiers.
                    // jobId is an int, so it is appended as plain decimal digits.
                    strQuery = "Select Name,Id,CanRenameOnRestore,CanUpgrade,DisplayName,DiskSizeRequired,DaysBeforePasswordExpirationToSendEmail,IsBackwardsCompatible,PersistedFileChunkSize,[Status],TypeName,[Version] FROM Farm where JobId=" + jobId;

                    // The query runs through the exporter against the same connection string,
                    // returning the farm rows as a DataTable.
                    var dt = objXlsxFileExporter.SelectDataTable(strQuery, conString.GetConnectionString());

                    // Transposing turns the farm's columns into rows before the report is built,
                    // so the farm properties are laid out as rows rather than as one wide row.
                    var newdt = objXlsxFileExporter.GenerateTransposedTable(dt);
                    // The transposed table is read through a DataTableReader because
                    // CreateScheduleReport takes a reader, not a table.
                    DataTableReader oResultReader1 = newdt.CreateDataReader();

                    // This call is awaited before the workbook is read back on the next step, so
                    // the report for this path is created before its contents are inspected.
                    await objXlsxFileExporter.CreateScheduleReport(oResultReader1, siteScope, jobId);

                    #endregion

                    // The workbook at the export path is read back. Its result decides which
                    // optional sheets below get filled, so this step must follow the farm report
                    // step above.
                    var xlexportFile = objXlsxFileExporter.ReadExcelFile(exportGetDirectory);
                    // Every optional block follows the same pattern: check the name against the
                    // read-back result, build a query joined to a parent table and filtered by
                    // this job, pass the sheet name, query and current index to the exporter, then
                    // advance the index. A sheet the result does not report gets no query and uses
                    // no index value.
                    if (xlexportFile.Contains("Feature Definitions") == true)
                    {
                        // Feature definitions are joined to their farm through Farm.uniqueId, so
                        // only definitions whose farm belongs to this job are selected. The farm
                        // name comes first as the owning column.
                        strQuery = @"SELECT Farm.Name, FeatureDefinition.Name AS FeatureDefinition, FeatureDefinition.ActivateOnDefault, FeatureDefinition.AlwaysForceInstall, FeatureDefinition.AutoActivateInCentralAdmin, 
                                          FeatureDefinition.CompatibilityLevel, FeatureDefinition.DefaultResourceFile, FeatureDefinition.Description, FeatureDefinition.DisplayName, FeatureDefinition.Hidden, FeatureDefinition.Id, 
                                          FeatureDefinition.ReceiverAssembly, FeatureDefinition.ReceiverClass, FeatureDefinition.Scope, FeatureDefinition.Status, FeatureDefinition.TypeName, FeatureDefinition.Version
                                          FROM  Farm INNER JOIN FeatureDefinition ON Farm.uniqueId = FeatureDefinition.Farm_uniqueId where Farm.JobId=" + jobId;

                        // The sheet name, the query and the current index go to the exporter
                        // together. The await means the next sheet's check does not start until
                        // this update has finished.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Feature Definitions", strQuery, inc);
                        inc = inc + 1;

                    }
                    if (xlexportFile.Contains("Servers") == true)
                    {
                        // Servers are linked to the farm through Server.Farm_uniqueId. The farm
                        // name is aliased as Farm, so that becomes the column's name in the result
                        // rather than Name.
                        strQuery = @"SELECT Farm.Name AS Farm, Server.DisplayName, Server.CacheHostApproachingThrottlingThresholdPercentage, Server.CanUpgrade, Server.Address, Server.Id, Server.IsBackwardsCompatible, 
                                              Server.Name, Server.NeedsUpgrade, Server.Role, Server.Status, Server.TypeName, Server.Version
                                              FROM Server INNER JOIN Farm ON Server.Farm_uniqueId = Farm.uniqueId where Farm.JobId=" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Servers", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Services") == true)
                    {
                        // Service.Name is aliased as Expr1 so it does not share a column name with
                        // Farm.Name in the same result.
                        strQuery = @"SELECT Service.TypeName, Farm.Name, Service.Status, Service.Required, Service.ApplicationCount, Service.CanUpgrade, Service.DisplayName, Service.Id, Service.InstancesCount, 
                                              Service.IsBackwardsCompatible, Service.Name AS Expr1, Service.NeedsUpgrade, Service.Version
                                              FROM Farm INNER JOIN Service ON Farm.uniqueId = Service.Farm_uniqueId WHERE Farm.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Services", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Farm Solutions") == true)
                    {
                        // Farm solutions follow the same join pattern as the features, through
                        // Farm_uniqueId. The solution name is aliased as Solution so it is
                        // distinct from the farm name.
                        strQuery = @"SELECT Farm.Name, FarmSolution.Name AS Solution, FarmSolution.DisplayName, FarmSolution.Id, FarmSolution.Deployed, FarmSolution.DeployedServersCount, FarmSolution.DeployedServers, 
                                              FarmSolution.DeployedWebApplicationsCount, FarmSolution.DeploymentState, FarmSolution.IsWebPartPackage, FarmSolution.JobExist, FarmSolution.JobStatus, 
                                              FarmSolution.LanguagePacksCount, FarmSolution.LastOperationDetails, FarmSolution.LastOperationEndTime, FarmSolution.LastOperationResult, FarmSolution.Status, FarmSolution.TypeName, 
                                              FarmSolution.Version, FarmSolution.SolutionId FROM Farm INNER JOIN FarmSolution ON Farm.uniqueId = FarmSolution.Farm_uniqueId WHERE Farm.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Farm Solutions", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Web Applications") == true)
                    {
                        // At scope 0 the Web Applications query includes the farm name by joining
                        // Farm on JobId. At any other scope it reads the WebApplication table
                        // alone with the same property columns, so the sheet has one column fewer.
                        if (siteScope == 0)
                        {
                            // The join is on JobId rather than on a farm key, so each web
                            // application row is paired with every farm row stored for the same
                            // job.
                            strQuery = @"SELECT Farm.Name, WebApplication.Title AS WebApplication, WebApplication.Id, WebApplication.Version, WebApplication.AllowAnonomous, 
                                              WebApplication.AllowSharePointDesignertobeusedinthisWebApplication, WebApplication.AllowSiteCollectionAdministratorstoDetachPages, 
                                              WebApplication.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages, WebApplication.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite, 
                                              WebApplication.AllowWebPartsToCommunicate, WebApplication.AllowAccessToWebPartCatalog, WebApplication.AllowContributorsToEditScriptableWebParts, 
                                              WebApplication.AllowClientObjectModelRequiresUserRemoteAPIsPermission, WebApplication.AllowUseBasicAuthentication, WebApplication.AuthenticationMode, 
                                              WebApplication.AuthenticationProvider, WebApplication.AlertsEnabled, WebApplication.AlertsLimited, WebApplication.BlogAPIEnabled, WebApplication.BlogAPIAuthenticationEnabled, 
                                              WebApplication.BlockedFileTypes, WebApplication.ChangeLogExpirationEnabled, WebApplication.DataRetrievalService, WebApplication.DefaultTimeZone, WebApplication.DefaultQuotaTemplate, 
                                              WebApplication.DefaultServerComment, WebApplication.DisableCoauthoring, WebApplication.DiskSizeRequired, WebApplication.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled, 
                                              WebApplication.DataSouceTimeout, WebApplication.DailyUnthrottledOperationsHour, WebApplication.DailyUnthrottledOperationsMinute, WebApplication.DailyUnthrottledOperationsDuration, 
                                              WebApplication.EmailToNoPermissionWorkflowParticipantsEnabled, WebApplication.EventLogRetentionPeriod, WebApplication.EmailFromAddress, WebApplication.EmailReplyToAddress, 
                                              WebApplication.EnableClientIntegration, WebApplication.ExternalWorkflowParticipantsEnabled, WebApplication.ForceseekEnabled, WebApplication.HostName, 
                                              WebApplication.IncomingEmailServerAddress, WebApplication.InheritDataRetrievalSettings, WebApplication.IsAdministrationWebApplication, 
                                              WebApplication.InheritCentralAdministrationApplicationSettings, WebApplication.LimitResponseSize, WebApplication.ListViewThreshold, 
                                              WebApplication.ListViewThresholdforAuditorsandAdministrators, WebApplication.ListViewLookupThreshold, WebApplication.MaximumUploadSize, WebApplication.MaximumAlerts, 
                                              WebApplication.MaximumUniquePermissionsPerList, WebApplication.MaxSizeForSelfServiceEvalSiteCreationMB, WebApplication.MaxQueryLookupFields, WebApplication.NeedsUpgrade, 
                                              WebApplication.NumberofNotificationBeforeDeletion, WebApplication.ObjectModelOverride, WebApplication.OutboundMailReplyToAddress, WebApplication.OutboundMailSenderAddress, 
                                              WebApplication.OutboundMmsServiceAccount, WebApplication.OutboundSmsServiceAccount, WebApplication.PresenseEnabled, WebApplication.PortNumber, 
                                              WebApplication.ReadOnlyMaintenanceLink, WebApplication.RSSFeedsEnabled, WebApplication.RecycleBinEnabled, WebApplication.RecycleBinCleanUpEnabled, 
                                              WebApplication.RecycleBinRetentionPeriod, WebApplication.RequireSecondaryContact, WebApplication.RenderingFromMetainfoEnable, WebApplication.SecurityValidationEnabled, 
                                              WebApplication.SecurityValidationExpires, WebApplication.SecurityValidationTimeout, WebApplication.ScopeExternalConnectionsToSiteSubscriptions, 
                                              WebApplication.SendLoginCredentialsByEmail, WebApplication.SecondStageRecycleBinQuota, WebApplication.ServiceEnabled, WebApplication.SendUnusedSiteCollectionEmailNotification, 
                                              WebApplication.SendNotificationsAfter, WebApplication.SelfServiceSiteCreatingEnabled, WebApplication.SelfServiceCreationParentSiteUrl, WebApplication.SelfServiceCreationQuotaTemplate, 
                                              WebApplication.SelfServiceSiteCustomFormUrl, WebApplication.SendSiteUpgradeEmails, WebApplication.SendUnusedSiteCollectionNotifications, 
                                              WebApplication.ServiceApplicationProxyGroupName, WebApplication.ShowStartASiteMenuItem, WebApplication.SiteDataServersCount, WebApplication.SitesCount, WebApplication.Status, 
                                              WebApplication.StorageMetricsProcessingDuration, WebApplication.SuiteBarBrandingElementHtml, WebApplication.TypeName, WebApplication.UnthrottledPrivilegedOperationWindowEnabled, 
                                              WebApplication.UnusedSiteNotificationPeriod, WebApplication.UpgradeEvalSitesRetentionDays, WebApplication.UpgradeMaintenanceLink, WebApplication.UpgradeReminderDelay, 
                                              WebApplication.UseClaimsAuthentication, WebApplication.UseExternalUrlZoneForAlerts, WebApplication.UpdateSupportEnabled, WebApplication.UserDefinedWorkflowsEnabled, 
                                              WebApplication.UserPhotoErrorExpiration, WebApplication.UserPhotoExpiration, WebApplication.UserPhotoImportEnabled, WebApplication.UserPhotoOnlineImportEnabled, 
                                              WebApplication.UseSecuritySocketLayer, WebApplication.UnconfirmedSiteCollectionDeletionEnabled, WebApplication.WebServiceName, WebApplication.UserPermission, 
                                              WebApplication.ApplicationPool_Name, WebApplication.ApplicationPool_DisplayName, WebApplication.ApplicationPool_UserName, WebApplication.ApplicationPool_Version
                                              FROM Farm INNER JOIN WebApplication ON Farm.JobId = WebApplication.JobId WHERE  WebApplication.JobId =" + jobId;
                        }
                        else
                        {
                            // This is the same column list as the scope 0 query, without the
                            // leading farm name, and filtered directly on WebApplication.JobId.
                            strQuery = @"SELECT WebApplication.Title AS WebApplication, WebApplication.Id, WebApplication.Version, WebApplication.AllowAnonomous, 
                                              WebApplication.AllowSharePointDesignertobeusedinthisWebApplication, WebApplication.AllowSiteCollectionAdministratorstoDetachPages, 
                                              WebApplication.AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages, WebApplication.AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite, 
                                              WebApplication.AllowWebPartsToCommunicate, WebApplication.AllowAccessToWebPartCatalog, WebApplication.AllowContributorsToEditScriptableWebParts, 
                                              WebApplication.AllowClientObjectModelRequiresUserRemoteAPIsPermission, WebApplication.AllowUseBasicAuthentication, WebApplication.AuthenticationMode, 
                                              WebApplication.AuthenticationProvider, WebApplication.AlertsEnabled, WebApplication.AlertsLimited, WebApplication.BlogAPIEnabled, WebApplication.BlogAPIAuthenticationEnabled, 
                                              WebApplication.BlockedFileTypes, WebApplication.ChangeLogExpirationEnabled, WebApplication.DataRetrievalService, WebApplication.DefaultTimeZone, WebApplication.DefaultQuotaTemplate, 
                                              WebApplication.DefaultServerComment, WebApplication.DisableCoauthoring, WebApplication.DiskSizeRequired, WebApplication.DocumentLibraryCalloutOfficeWebAppPreviewersDisabled, 
                                              WebApplication.DataSouceTimeout, WebApplication.DailyUnthrottledOperationsHour, WebApplication.DailyUnthrottledOperationsMinute, WebApplication.DailyUnthrottledOperationsDuration, 
                                              WebApplication.EmailToNoPermissionWorkflowParticipantsEnabled, WebApplication.EventLogRetentionPeriod, WebApplication.EmailFromAddress, WebApplication.EmailReplyToAddress, 
                                              WebApplication.EnableClientIntegration, WebApplication.ExternalWorkflowParticipantsEnabled, WebApplication.ForceseekEnabled, WebApplication.HostName, 
                                              WebApplication.IncomingEmailServerAddress, WebApplication.InheritDataRetrievalSettings, WebApplication.IsAdministrationWebApplication, 
                                              WebApplication.InheritCentralAdministrationApplicationSettings, WebApplication.LimitResponseSize, WebApplication.ListViewThreshold, 
                                              WebApplication.ListViewThresholdforAuditorsandAdministrators, WebApplication.ListViewLookupThreshold, WebApplication.MaximumUploadSize, WebApplication.MaximumAlerts, 
                                              WebApplication.MaximumUniquePermissionsPerList, WebApplication.MaxSizeForSelfServiceEvalSiteCreationMB, WebApplication.MaxQueryLookupFields, WebApplication.NeedsUpgrade, 
                                              WebApplication.NumberofNotificationBeforeDeletion, WebApplication.ObjectModelOverride, WebApplication.OutboundMailReplyToAddress, WebApplication.OutboundMailSenderAddress, 
                                              WebApplication.OutboundMmsServiceAccount, WebApplication.OutboundSmsServiceAccount, WebApplication.PresenseEnabled, WebApplication.PortNumber, 
                                              WebApplication.ReadOnlyMaintenanceLink, WebApplication.RSSFeedsEnabled, WebApplication.RecycleBinEnabled, WebApplication.RecycleBinCleanUpEnabled, 
                                              WebApplication.RecycleBinRetentionPeriod, WebApplication.RequireSecondaryContact, WebApplication.RenderingFromMetainfoEnable, WebApplication.SecurityValidationEnabled, 
                                              WebApplication.SecurityValidationExpires, WebApplication.SecurityValidationTimeout, WebApplication.ScopeExternalConnectionsToSiteSubscriptions, 
                                              WebApplication.SendLoginCredentialsByEmail, WebApplication.SecondStageRecycleBinQuota, WebApplication.ServiceEnabled, WebApplication.SendUnusedSiteCollectionEmailNotification, 
                                              WebApplication.SendNotificationsAfter, WebApplication.SelfServiceSiteCreatingEnabled, WebApplication.SelfServiceCreationParentSiteUrl, WebApplication.SelfServiceCreationQuotaTemplate, 
                                              WebApplication.SelfServiceSiteCustomFormUrl, WebApplication.SendSiteUpgradeEmails, WebApplication.SendUnusedSiteCollectionNotifications, 
                                              WebApplication.ServiceApplicationProxyGroupName, WebApplication.ShowStartASiteMenuItem, WebApplication.SiteDataServersCount, WebApplication.SitesCount, WebApplication.Status, 
                                              WebApplication.StorageMetricsProcessingDuration, WebApplication.SuiteBarBrandingElementHtml, WebApplication.TypeName, WebApplication.UnthrottledPrivilegedOperationWindowEnabled, 
                                              WebApplication.UnusedSiteNotificationPeriod, WebApplication.UpgradeEvalSitesRetentionDays, WebApplication.UpgradeMaintenanceLink, WebApplication.UpgradeReminderDelay, 
                                              WebApplication.UseClaimsAuthentication, WebApplication.UseExternalUrlZoneForAlerts, WebApplication.UpdateSupportEnabled, WebApplication.UserDefinedWorkflowsEnabled, 
                                              WebApplication.UserPhotoErrorExpiration, WebApplication.UserPhotoExpiration, WebApplication.UserPhotoImportEnabled, WebApplication.UserPhotoOnlineImportEnabled, 
                                              WebApplication.UseSecuritySocketLayer, WebApplication.UnconfirmedSiteCollectionDeletionEnabled, WebApplication.WebServiceName, WebApplication.UserPermission, 
                                              WebApplication.ApplicationPool_Name, WebApplication.ApplicationPool_DisplayName, WebApplication.ApplicationPool_UserName, WebApplication.ApplicationPool_Version
                                              FROM  WebApplication  WHERE  WebApplication.JobId =" + jobId;
                        }
                        // Both scope branches share this one update call, so the sheet name and
                        // index handling do not depend on scope.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Web Applications", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Web Application Features") == true)
                    {
                        // Web application features are joined through WebApplication_uniqueId, and
                        // the web application title is aliased as WebApplication to mark the
                        // owning row.
                        strQuery = @"SELECT WebApplication.Title AS WebApplication, WebApplicationFeature.FolderName, WebApplicationFeature.ActivateOnDefault, WebApplicationFeature.AlwaysForceInstall, 
                                    WebApplicationFeature.ActivationDependencyFeature, WebApplicationFeature.AutoActivateInCentralAdmin, WebApplicationFeature.CompatibilityLevel, WebApplicationFeature.DefaultResourceFile, 
                                    WebApplicationFeature.DisplayName, WebApplicationFeature.Description, WebApplicationFeature.Hidden, WebApplicationFeature.Id, WebApplicationFeature.Name, WebApplicationFeature.Scope, 
                                    WebApplicationFeature.Status, WebApplicationFeature.Version FROM WebApplication INNER JOIN WebApplicationFeature ON WebApplication.uniqueId = WebApplicationFeature.WebApplication_uniqueId
                                    WHERE     WebApplication.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Web Application Features", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Content Databases") == true)
                    {
                        // Content databases are tied to their web application through
                        // WebApplication_uniqueId. Only databases under web applications of this
                        // job are listed.
                        strQuery = @"SELECT WebApplication.Title AS WebApplication, ContentDatabase.Name, ContentDatabase.Id, ContentDatabase.Server, ContentDatabase.IsExistsInFarm, ContentDatabase.IsAttachedToFarm, 
                                              ContentDatabase.SiteCount, ContentDatabase.MaximumNumberofSites, ContentDatabase.DiskSizeRequiredForBackup
                                              FROM WebApplication INNER JOIN ContentDatabase ON WebApplication.uniqueId = ContentDatabase.WebApplication_uniqueId
                                              WHERE WebApplication.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Content Databases", strQuery, inc);
                        inc = inc + 1;
                    }

                    if (xlexportFile.Contains("Site Collections") == true)
                    {
                        // As with Web Applications, scope 0 adds the owning web application's
                        // title. The other branch selects from SiteCollection alone.
                        if (siteScope == 0)
                        {
                            // This join matches on both JobId and WebApplication.Id =
                            // SiteCollection.WebapplicationName. Each site collection is paired
                            // with the web application whose Id equals that stored value within
                            // the same job.
                            strQuery = @"SELECT WebApplication.Title AS WebApplication, SiteCollection.url, SiteCollection.AllowDesigner, SiteCollection.AllowMasterPageEditing, SiteCollection.AllowRevertFromTemplate, 
                                              SiteCollection.AllowUnsafeUpdates, SiteCollection.AllowRSSFeed, SiteCollection.AllWebs, SiteCollection.Archived, SiteCollection.AuditLogTrimmingCallout, SiteCollection.AuditLogTrimmingRetention,
                                               SiteCollection.AverageResourceUsage, SiteCollection.BrowserDocumentsEnabled, SiteCollection.CanUpgrade, SiteCollection.CertificationDate, SiteCollection.ConfirmUsage, 
                                              SiteCollection.CompatibilityLevel, SiteCollection.CurrentResourceUsage, SiteCollection.DeadWebNotificationCount, SiteCollection.ExpirationDate, SiteCollection.HostHeader, 
                                              SiteCollection.HostName, SiteCollection.Id, SiteCollection.AllowAnonomous, SiteCollection.Impersonating, SiteCollection.EvalSite, SiteCollection.ReadLocked, 
                                              SiteCollection.LastContentModifiedDate, SiteCollection.LastSecurityModified, SiteCollection.LockIssues, SiteCollection.NeedsUpgrade, SiteCollection.MaintainanceMode, 
                                              SiteCollection.OutGoingEmailAddress, SiteCollection.Owner, SiteCollection.Port, SiteCollection.PortalName, SiteCollection.ReadOnly, SiteCollection.ResourceQuotaExceeded, 
                                              SiteCollection.ResouecQuotaExceededNotificationSent, SiteCollection.ResourceQuotaWarningNotificationSent, SiteCollection.SchemaVersion, SiteCollection.ServerRelativeURL, 
                                              SiteCollection.ShareByEmailEnabled, SiteCollection.SharebyLinkEnabled, SiteCollection.ShaowURLStructure, SiteCollection.SiteSubscription, SiteCollection.SourceSiteId, 
                                              SiteCollection.SyndicationEnabled, SiteCollection.TrimAuditLog, SiteCollection.Upgrading, SiteCollection.UserAccountDirectoryPath, SiteCollection.UserCodeEnabled, 
                                              SiteCollection.UserDefinedWorkFlowEnabled, SiteCollection.WarningNotificationSent, SiteCollection.WebapplicationName, SiteCollection.WriteLocked, SiteCollection.Zone, SiteCollection.quotaId, 
                                              SiteCollection.InvitedUserMaximumLevel, SiteCollection.StorageMaximumLevel, SiteCollection.StorageLevelWarning, SiteCollection.UserCodeMaximumLevel, 
                                              SiteCollection.UserCodeWarningLevel FROM  WebApplication INNER JOIN SiteCollection ON WebApplication.JobId = SiteCollection.JobId AND WebApplication.Id = SiteCollection.WebapplicationName
                                              WHERE WebApplication.JobId =" + jobId;
                        }
                        else
                        {
                            // This is the same columns as the scope 0 query, minus the web
                            // application title, filtered on SiteCollection.JobId only.
                            strQuery = @"SELECT SiteCollection.url, SiteCollection.AllowDesigner, SiteCollection.AllowMasterPageEditing, SiteCollection.AllowRevertFromTemplate, 
                                              SiteCollection.AllowUnsafeUpdates, SiteCollection.AllowRSSFeed, SiteCollection.AllWebs, SiteCollection.Archived, SiteCollection.AuditLogTrimmingCallout, SiteCollection.AuditLogTrimmingRetention,
                                               SiteCollection.AverageResourceUsage, SiteCollection.BrowserDocumentsEnabled, SiteCollection.CanUpgrade, SiteCollection.CertificationDate, SiteCollection.ConfirmUsage, 
                                              SiteCollection.CompatibilityLevel, SiteCollection.CurrentResourceUsage, SiteCollection.DeadWebNotificationCount, SiteCollection.ExpirationDate, SiteCollection.HostHeader, 
                                              SiteCollection.HostName, SiteCollection.Id, SiteCollection.AllowAnonomous, SiteCollection.Impersonating, SiteCollection.EvalSite, SiteCollection.ReadLocked, 
                                              SiteCollection.LastContentModifiedDate, SiteCollection.LastSecurityModified, SiteCollection.LockIssues, SiteCollection.NeedsUpgrade, SiteCollection.MaintainanceMode, 
                                              SiteCollection.OutGoingEmailAddress, SiteCollection.Owner, SiteCollection.Port, SiteCollection.PortalName, SiteCollection.ReadOnly, SiteCollection.ResourceQuotaExceeded, 
                                              SiteCollection.ResouecQuotaExceededNotificationSent, SiteCollection.ResourceQuotaWarningNotificationSent, SiteCollection.SchemaVersion, SiteCollection.ServerRelativeURL, 
                                              SiteCollection.ShareByEmailEnabled, SiteCollection.SharebyLinkEnabled, SiteCollection.ShaowURLStructure, SiteCollection.SiteSubscription, SiteCollection.SourceSiteId, 
                                              SiteCollection.SyndicationEnabled, SiteCollection.TrimAuditLog, SiteCollection.Upgrading, SiteCollection.UserAccountDirectoryPath, SiteCollection.UserCodeEnabled, 
                                              SiteCollection.UserDefinedWorkFlowEnabled, SiteCollection.WarningNotificationSent, SiteCollection.WebapplicationName, SiteCollection.WriteLocked, SiteCollection.Zone, SiteCollection.quotaId, 
                                              SiteCollection.InvitedUserMaximumLevel, SiteCollection.StorageMaximumLevel, SiteCollection.StorageLevelWarning, SiteCollection.UserCodeMaximumLevel, 
                                              SiteCollection.UserCodeWarningLevel FROM  SiteCollection WHERE SiteCollection.JobId =" + jobId;
                        }
                        // A single update call serves both scope branches. The index advances
                        // once, whichever query was used.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Site Collections", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Templates") == true)
                    {
                        // List templates are joined to their site collection through
                        // SiteCollection_uniqueId. Unique is bracket-quoted because UNIQUE is a
                        // SQL keyword.
                        strQuery = @"SELECT SiteCollection.url, ListTemplate.Name, ListTemplate.InternalName, ListTemplate.AllowFolderCreation, ListTemplate.BaseType, ListTemplate.CategoryType, ListTemplate.DocumentTemplate, 
                                              ListTemplate.EditPage, ListTemplate.FeatureID, ListTemplate.Hidden, ListTemplate.ImageUrl, ListTemplate.IsCustomTemplate, ListTemplate.NewPage, ListTemplate.OnQuickLaunch, 
                                              ListTemplate.Type, ListTemplate.[Unique] FROM SiteCollection INNER JOIN ListTemplate ON SiteCollection.uniqueId = ListTemplate.SiteCollection_uniqueId
                                              WHERE SiteCollection.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Templates", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Web Templates") == true)
                    {
                        // Web templates use the same site-collection join as list templates, with
                        // the site collection url as the leading column.
                        strQuery = @"SELECT SiteCollection.url, WebTemplate.Title, WebTemplate.Name, WebTemplate.AllowGlobalFeaturesAssociation, WebTemplate.CompatibilityLevel, WebTemplate.DisplayCategory, 
                                              WebTemplate.FileterCategory, WebTemplate.ImageUrl, WebTemplate.ID, WebTemplate.IsCustomTemplate, WebTemplate.IsFarmWideTemplate, WebTemplate.IsHidden, 
                                              WebTemplate.IsRootWebonly, WebTemplate.IssubwebOnly, WebTemplate.LCID, WebTemplate.SupportsMultipleUI, WebTemplate.UserLicensingId, 
                                              WebTemplate.VisibilityFeatureDependencyId FROM SiteCollection INNER JOIN WebTemplate ON SiteCollection.uniqueId = WebTemplate.SiteCollection_uniqueId
                                              WHERE SiteCollection.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Web Templates", strQuery, inc);
                        inc = inc + 1;
                    }

                    if (xlexportFile.Contains("Site Solutions") == true)
                    {
                        // Site collection solutions mirror the farm solutions column set, but they
                        // are keyed to the site collection through SiteCollection_uniqueId rather
                        // than to the farm.
                        strQuery = @"SELECT SiteCollection.url, SiteCollectionSolution.Name, SiteCollectionSolution.Id, SiteCollectionSolution.DisplayName, SiteCollectionSolution.Deployed, SiteCollectionSolution.DeployedServersCount, 
                                              SiteCollectionSolution.DeployedServers, SiteCollectionSolution.DeployedWebApplicationsCount, SiteCollectionSolution.IsWebPartPackage, SiteCollectionSolution.DeploymentState, 
                                              SiteCollectionSolution.JobExist, SiteCollectionSolution.JobStatus, SiteCollectionSolution.LanguagePacksCount, SiteCollectionSolution.LastOperationDetails, 
                                              SiteCollectionSolution.LastOperationEndTime, SiteCollectionSolution.LastOperationResult, SiteCollectionSolution.Status, SiteCollectionSolution.TypeName, SiteCollectionSolution.Version, 
                                              SiteCollectionSolution.SolutionId FROM SiteCollection INNER JOIN SiteCollectionSolution ON SiteCollection.uniqueId = SiteCollectionSolution.SiteCollection_uniqueId
                                              WHERE SiteCollection.JobId = " + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Site Solutions", strQuery, inc);
                        inc = inc + 1;
                    }

                    if (xlexportFile.Contains("Sites") == true)
                    {
                        // The Sites sheet reads the Web table directly, with no join, filtered on
                        // Web.JobId. FirstUniqueAncestorWeb is aliased as Web. Site, Exists and
                        // Language are bracket-quoted, since EXISTS is a SQL keyword.
                        strQuery = @"SELECT Url, FirstUniqueAncestorWeb as Web,[Site],ServerRelativeUrl, Alerts, AllowAutomaticASPXPageIndexing, AllowDesignerForCurrentUser, AllowMasterPageEditingForCurrentUser, AllowRevertFromTemplateForCurrentUser, 
                         AllowRssFeeds,AllowUnsafeUpdates, AllRolesForCurrentUser, AllUsers, AllWebTemplatesAllowed, AlternateCssUrl, AlternateHeader, AnonymousPermMask64, AnonymousState, AppDatabaseName, 
                         AppDatabaseServerReferenceId, AppDatabaseTargetApplicationId, AppInstanceId, ASPXPageIndexed, ASPXPageIndexMode, AssociatedGroups, AssociatedMemberGroup, AssociatedOwnerGroup, 
                         AssociatedVisitorGroup, Audit, Author, AvailableFields, CacheAllSchema, ClientFormWebDataCount, ClientTag, Configuration, Created, CurrencyLocaleID, CurrentChangeToken, CurrentUser, 
                         CustomJavaScriptFileUrl, CustomMasterUrl, CustomUploadPage, DescriptionResource, DocTemplates, DocumentLibraryCalloutOfficeWebAppPreviewersDisabled, EffectivePresenceEnabled, 
                         EnableMinimalDownload, EventReceivers, ExcludeFromOfflineClient, ExecuteUrl, [Exists], FeatureDefinitions, FieldTypeDefinitionCollection, FileDialogPostProcessorId, Files, 
                         FirstUniqueRoleDefinitionWeb, Folders, HasUniqueRoleAssignments, HasUniqueRoleDefinitions, HideSiteContentsLink,ID, IncludeSupportingFolders, IndexedPropertyKeys, IsADAccountCreationMode, 
                         IsADEmailEnabled, IsAppWeb, IsMultilingual, IsRootWeb, [Language], LastItemModifiedDate, Lists, ListTemplates, Locale, MasterPageReferenceEnabled, MasterUrl, Modules, Name, NoCrawl, 
                         NonHostHeaderUrl, OverwriteTranslationsOnChange, ParentWebId, ParserEnabled, PortalMember,PortalName, PortalSubscriptionUrl, PortalUrl, PresenceEnabled, Provisioned, QuickLaunchEnabled, 
                         ItemsInRecycleBin, RecycleBinEnabled, RegionalSettingsCalendarType, RegionalSettingsDateFormat, RegionalSettingsInstalledLanguages, RequestAccessEmail, RequestAccessEnabled, 
                         RequireDynamicCanary, RootFolder, SaveSiteAsTemplateEnabled, ShowUrlStructureForCurrentUser, SiteAdministrators, SiteClientTag,SiteLogoDescription, SiteLogoUrl, SiteUserInfoList, 
                        SyndicationEnabled, ThemedCssFolderUrl, Title, TreeViewEnabled, UICulture, UIVersion, UserCustomActions, UserIsSiteAdmin, UserIsWebAdmin, UserResources, Users, ViewStyles, Webs, WebTemplate, 
                         WebTemplateId, WorkflowAssociations, Workflows, WorkflowTemplates
                         FROM Web  where Web.JobId=" + jobId;

                        // The sheet is still named Sites even though the rows come from the Web
                        // table.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Sites", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Site Features") == true)
                    {
                        // Site features are joined to Web through Web_uniqueId, so each feature
                        // row carries the url of the web it was collected from.
                        strQuery = @"SELECT Web.Url, SiteFeature.Name AS SiteFeature, SiteFeature.ActivateOnDefault, SiteFeature.AlwaysForceInstall, SiteFeature.ActivationDependencyFeature, SiteFeature.AutoActivateInCentralAdmin, 
                                              SiteFeature.CompatibilityLevel, SiteFeature.DefaultResourceFile, SiteFeature.DisplayName, SiteFeature.Description, SiteFeature.FolderName, SiteFeature.Hidden, SiteFeature.Id, SiteFeature.Scope, 
                                              SiteFeature.Status, SiteFeature.Version FROM SiteFeature INNER JOIN Web ON SiteFeature.Web_uniqueId = Web.uniqueId WHERE Web.JobId = " + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Site Features", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Site Columns") == true)
                    {
                        // Site columns use the same Web_uniqueId join. The column title is aliased
                        // as SiteColumn so it reads as the field name next to the web url.
                        strQuery = @"SELECT     Web.Url, SiteColumn.Title AS SiteColumn, SiteColumn.AllowDeletion, SiteColumn.CalloutMenu, SiteColumn.CalloutMenuAllowed, SiteColumn.CanBeDeleted, SiteColumn.DisplayedInEditForm, 
                                              SiteColumn.IsHiddenThroughUserInterface, SiteColumn.IsDefaultListField, SiteColumn.DefaultValue, SiteColumn.Description, SiteColumn.DirectionOfReadingOrder, SiteColumn.DisplaySize, 
                                              SiteColumn.EnforceUniqueValues, SiteColumn.EntityPropertyName, SiteColumn.FieldTypeDefinition, SiteColumn.FieldValueType, SiteColumn.IsFilterable, SiteColumn.FilterableNoRecurrence, 
                                              SiteColumn.IsDerivedFromBaseType, SiteColumn.Hidden, SiteColumn.Id, SiteColumn.IsIndexable, SiteColumn.IsIndexed, SiteColumn.ListItemMenu, SiteColumn.FieldCrawlBySearchEngine, 
                                              SiteColumn.ParentList, SiteColumn.IsReorderable, SiteColumn.IsFieldRequiredValue, SiteColumn.IsReadOnlyField, SiteColumn.Scope, SiteColumn.StaticName, SiteColumn.Sortable, 
                                              SiteColumn.Type, SiteColumn.Version FROM Web INNER JOIN SiteColumn ON Web.uniqueId = SiteColumn.Web_uniqueId WHERE Web.JobId = " + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Site Columns", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Groups") == true)
                    {
                        // Group is bracket-quoted wherever it appears, as a table and as a column
                        // prefix, because GROUP is a SQL keyword.
                        strQuery = @"SELECT  Web.Url, [Group].Name, [Group].AllowMembersEditMembership, [Group].AllowRequestToJoinLeave, [Group].AutoAcceptRequestToJoinLeave, [Group].CanCurrentUserEditMembership, 
                                              [Group].CanCurrentUserManageGroup, [Group].CanCurrentUserViewMembership, [Group].ContainsCurrentUser, [Group].Description, [Group].DistributionGroupAlias, [Group].DistributionGroupEmail, 
                                              [Group].DistributionGroupErrorMessage, [Group].ExplicitlyContainsCurrentUser, [Group].ID, [Group].IsHiddenInUI, [Group].LoginName, [Group].OnlyAllowMembersViewMembership, [Group].Owner, 
                                              [Group].ParentWeb, [Group].RequestToJoinLeaveEmailSetting, [Group].Users FROM Web INNER JOIN [Group] ON Web.uniqueId = [Group].Web_uniqueId WHERE Web.JobId = " + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Groups", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Site Content Types") == true)
                    {
                        // Site content types are joined through Web_uniqueId like the other
                        // web-level sheets, with the web url as the first column.
                        strQuery = @"SELECT Web.Url, SiteContentType.Name, SiteContentType.Description, SiteContentType.DescriptionResource, SiteContentType.DisplayFormTemplateName, SiteContentType.DisplayFormUrl, 
                                              SiteContentType.DocumentTemplate, SiteContentType.DocumentTemplateUrl, SiteContentType.EditFormTemplateName, SiteContentType.EditFormUrl, SiteContentType.EventReceivers, 
                                              SiteContentType.FeatureId, SiteContentType.FieldLinksCount, SiteContentType.Hidden, SiteContentType.Id, SiteContentType.JSLink, SiteContentType.MobileDisplayFormUrl, 
                                              SiteContentType.MobileEditFormUrl, SiteContentType.MobileNewFormUrl, SiteContentType.NameResource, SiteContentType.NewDocumentControl, SiteContentType.NewFormTemplateName, 
                                              SiteContentType.NewFormUrl, SiteContentType.Parent, SiteContentType.ParentWeb, SiteContentType.ReadOnly, SiteContentType.RequireClientRenderingOnNew, SiteContentType.ResourceFolder, 
                                              SiteContentType.Scope, SiteContentType.Sealed, SiteContentType.Version, SiteContentType.WorkflowAssociationsCount FROM Web INNER JOIN SiteContentType ON Web.uniqueId = SiteContentType.Web_uniqueId
                                              WHERE Web.JobId =" + jobId;
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("Site Content Types", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("Lists and Libraries") == true)
                    {

                        // Lists are paired with site collections on JobId only, so every list row
                        // appears once for each site collection stored for the job. Each row's url
                        // is that of the paired site collection.
                        strQuery = @"SELECT SiteCollection.url, List.Title AS List, List.AlertTemplate, List.AllowContentTypes, List.AllowDeletion, List.AllowEveryoneViewItems, List.AllowMultiResponses, List.AllowRssFeeds, 
                                              List.AllRolesForCurrentUser, List.Author, List.BaseType, List.CanReceiveEmail, List.ContentTypesEnabled, List.DefaultDisplayFormUrl, List.DefaultEditFormUrl, List.DefaultItemOpenUseListSetting, 
                                              List.DefaultNewFormUrl, List.DefaultViewUrl, List.Direction, List.DisableGridEditing, List.DraftVersionVisibility, List.EmailAlias, List.EmailNotificationEnabled, List.EnableAttachments, 
                                              List.ListDeployedWithDependentList, List.EnableFolderCreation, List.EnableMinorVersions, List.ContentApprovalEnabled, List.EnablePeopleSelector, List.EnableResourceSelector, 
                                              List.EnableSchemaCaching, List.RSSSyndicationEnabled, List.EnableThrottling, List.VersioningEnabled, List.EnforceDataValidation, List.EntityTypeName, List.ExcludeFromTemplate, 
                                              List.FetchPropertyBagForListView, List.FoldersCount, List.ForceCheckout, List.ForceDefaultContentType, List.FormsCount, List.HasExternalDataSource, List.HasUniqueRoleAssignments, 
                                              List.Hidden, List.ID, List.ImageUrl, List.IsInformationRightsManagementEnabled, List.IsInformationRightsManagementExpired, List.IsInformationRightsManagementRejectionEnabled, 
                                              List.IsApplicationList, List.IsSiteAssetsLibrary, List.IsThrottled, List.ItemCount, List.LastItemDeletedDate, List.LastItemModifiedDate, List.ListItemEntityTypeFullName, List.MajorVersionLimit, 
                                              List.MajorWithMinorVersionsLimit, List.MobileDefaultDisplayFormUrl, List.MobileDefaultEditFormUrl, List.MobileDefaultNewFormUrl, List.MobileDefaultView, List.MobileDefaultViewUrl, 
                                              List.IsListInWokspaceSiteContainsMultipleInstance, List.NeedUpdateSiteClientTag, List.NavigateForFormsPages, List.NoCrawl, List.IsAppearsInQuickLaunch, List.IsReorderItemsEnabled, 
                                              List.ParentWeb, List.ParentWebID, List.ParentWebUrl, List.ReadOnlyUI, List.ReadSecuritySettings, List.RequestAccessEnabled, List.IsRestrictedToAccessTemplate, List.IsRestrictUserUpdates, 
                                              List.RootFolder, List.RootWebOnly, List.IsServerTemplateFolderCreationEnabled, List.ShowUser, List.SmsAlertTemplate, List.TitleResource, List.UseFormsForDisplay, List.ValidationFormula, 
                                              List.ValidationMessage, List.Version, List.WriteSecuritySettings FROM List INNER JOIN SiteCollection ON List.JobId = SiteCollection.JobId WHERE List.JobId =" + jobId;

                        // The index advances after this update just as it does for every other
                        // sheet, whatever name is passed here.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List and Libraries", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Content Types") == true)
                    {
                        // List content types are keyed to their list through List_uniqueId.
                        // ListContentType.ParentWeb is aliased as Url to give a leading location
                        // column.
                        strQuery = @"SELECT ListContentType.ParentWeb AS Url, List.Title AS List, List.ParentWeb, List.ParentWebUrl, ListContentType.Name AS ListContentType, ListContentType.Description, 
                                              ListContentType.DescriptionResource, ListContentType.DisplayFormTemplateName, ListContentType.DisplayFormUrl, ListContentType.DocumentTemplate, ListContentType.DocumentTemplateUrl, 
                                              ListContentType.EditFormTemplateName, ListContentType.EditFormUrl, ListContentType.EventReceivers, ListContentType.FeatureId, ListContentType.FieldLinksCount, ListContentType.Hidden, 
                                              ListContentType.Id, ListContentType.JSLink, ListContentType.MobileDisplayFormUrl, ListContentType.MobileEditFormUrl, ListContentType.MobileNewFormUrl, ListContentType.NameResource, 
                                              ListContentType.NewDocumentControl, ListContentType.NewFormTemplateName, ListContentType.NewFormUrl, ListContentType.Parent, ListContentType.ReadOnly, 
                                              ListContentType.RequireClientRenderingOnNew, ListContentType.ResourceFolder, ListContentType.Scope, ListContentType.Sealed, ListContentType.Version, 
                                              ListContentType.WorkflowAssociationsCount FROM List INNER JOIN ListContentType ON List.uniqueId = ListContentType.List_uniqueId WHERE List.JobId =" + jobId;

                        // The index given here depends on how many earlier sheets were present in
                        // the read-back result, not on a fixed position for this sheet.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Content Types", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Columns") == true)
                    {
                        // List columns are keyed through List_uniqueId. The list's parent web, its
                        // url and its title come first so each field can be traced to its list.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl, List.Title AS List, ListColumn.Name AS ListColumn, ListColumn.AllowDeletion, ListColumn.CalloutMenu, ListColumn.CalloutMenuAllowed, 
                                              ListColumn.CanBeDeleted, ListColumn.DisplayedInEditForm, ListColumn.IsHiddenThroughUserInterface, ListColumn.IsDefaultListField, ListColumn.DefaultValue, 
                                              ListColumn.DirectionOfReadingOrder, ListColumn.Description, ListColumn.DisplaySize, ListColumn.EnforceUniqueValues, ListColumn.EntityPropertyName, ListColumn.FieldTypeDefinition, 
                                              ListColumn.FieldValueType, ListColumn.IsFilterable, ListColumn.FilterableNoRecurrence, ListColumn.IsDerivedFromBaseType, ListColumn.Hidden, ListColumn.Id, ListColumn.IsIndexable, 
                                              ListColumn.IsIndexed, ListColumn.ListItemMenu, ListColumn.FieldCrawlBySearchEngine, ListColumn.ParentList, ListColumn.IsReadOnlyField, ListColumn.IsReorderable, 
                                              ListColumn.IsFieldRequiredValue, ListColumn.Scope, ListColumn.Sortable, ListColumn.StaticName, ListColumn.Title, ListColumn.Type, ListColumn.Version
                                              FROM List INNER JOIN ListColumn ON List.uniqueId = ListColumn.List_uniqueId WHERE List.JobId =" + jobId;

                        // After this call, inc equals 3 plus the number of optional sheets written
                        // so far.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Columns", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Event Recievers") == true)
                    {
                        // Event receivers are keyed to lists through List_uniqueId. The check and
                        // the update both use the same spelling of the sheet name, so they refer
                        // to the same sheet.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl,List.Title, EventReceiver.Name, EventReceiver.Id, EventReceiver.ContextItemUrl, EventReceiver.Credential, EventReceiver.Data, EventReceiver.Filter, EventReceiver.HostType, 
                                              EventReceiver.Synchronization, EventReceiver.Type, EventReceiver.Url FROM List INNER JOIN EventReceiver ON List.uniqueId = EventReceiver.List_uniqueId
                                              WHERE List.JobId =" + jobId;

                        // This update is skipped entirely when the read-back result does not
                        // report the sheet, and the index then stays unchanged.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Event Recievers", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Views") == true)
                    {
                        // List views use the same List_uniqueId join. The list title is aliased as
                        // List to match the other list-level sheets.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl, List.Title as List, ListView.ColumnsUsedInThisView, ListView.BaseViewID, ListView.ContentTypeId, ListView.DefaultView, 
                                              ListView.DefaultViewForContentType, ListView.IsViewModifiedInHTMLEditor, ListView.FormatsCount, ListView.Hidden, ListView.ID, ListView.ImageUrl, ListView.IncludeRootFolder, 
                                              ListView.InlineEditModeEnabled, ListView.JoinsCount, ListView.DocumentLevelInView, ListView.Method, ListView.MobileDefaultView, ListView.MobileItemLimit, ListView.MobileSimpleViewField, 
                                              ListView.MobileUrl, ListView.MobileView, ListView.ContentApprovelType, ListView.TypeOfApplicationToEditView, ListView.ItemsCanBeReordered, ListView.IsItemsDisplayedPageByPage, 
                                              ListView.IsPersonalView, ListView.IsReadOnlyView, ListView.IsViewSupportRecurrence, ListView.RequiresClientIntegration, ListView.RowLimit, ListView.RowLimitExceeded, ListView.Scope, 
                                              ListView.ServerRelativeUrl, ListView.IsTabularView, ListView.Threaded, ListView.ToolbarTemplateName, ListView.ToolbarType, ListView.Type, ListView.Url, ListView.XslLink
                                             FROM List INNER JOIN ListView ON List.uniqueId = ListView.List_uniqueId WHERE List.JobId =" + jobId;

                        // The view columns are written under this sheet name with the current
                        // index, which then moves to the next value.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Views", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Workflow Association") == true)
                    {
                        // Workflow associations are keyed through List_uniqueId, with the same
                        // three leading list columns as the other list-level sheets.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl,List.Title AS List, WorkflowAssociation.Name, WorkflowAssociation.AllowAsyncManualStart, WorkflowAssociation.AllowManual, WorkflowAssociation.AssociationData, WorkflowAssociation.Author, 
                                              WorkflowAssociation.AutoCleanupDays, WorkflowAssociation.AutoStartOnItemChange, WorkflowAssociation.AutoStartOnItemCreate, WorkflowAssociation.BaseId, 
                                              WorkflowAssociation.BaseTemplate, WorkflowAssociation.CompressInstanceData, WorkflowAssociation.ContentTypePushDown, WorkflowAssociation.Created, WorkflowAssociation.Enabled, 
                                              WorkflowAssociation.GloballyEnabled, WorkflowAssociation.Id, WorkflowAssociation.InstantiationUrl, WorkflowAssociation.InternalName, WorkflowAssociation.IsDeclarative, 
                                              WorkflowAssociation.IsAssociationReadOnly, WorkflowAssociation.MarkedForDelete, WorkflowAssociation.ModificationUrl, WorkflowAssociation.Modified, 
                                              WorkflowAssociation.PermissionsRequiredForStartWorkflow, WorkflowAssociation.SiteOverQuota, WorkflowAssociation.SiteWriteLocked, WorkflowAssociation.StatusUrl, 
                                              WorkflowAssociation.TaskListTitle FROM List INNER JOIN WorkflowAssociation ON List.uniqueId = WorkflowAssociation.List_uniqueId
                                              WHERE List.JobId =" + jobId;

                        // Like every update, this is awaited, so the sheets are written one at a
                        // time in the order of the blocks.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Workflow Association", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List User CustomerAction") == true)
                    {
                        // The Group column of UserCustomAction is bracket-quoted for the same
                        // keyword reason as the Group table. The title is aliased as
                        // UserCustomerAction, matching the sheet name.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl,List.Title, UserCustomAction.Title AS UserCustomerAction, UserCustomAction.[Group], UserCustomAction.Id, UserCustomAction.ImageUrl, UserCustomAction.Location, UserCustomAction.Name, 
                                              UserCustomAction.RegistrationId, UserCustomAction.RegistrationType, UserCustomAction.Rights, UserCustomAction.Scope, UserCustomAction.ScriptSrc, UserCustomAction.Sequence, 
                                              UserCustomAction.Url, UserCustomAction.VersionOfUserCustomAction
                                              FROM List INNER JOIN UserCustomAction ON List.uniqueId = UserCustomAction.List_uniqueId WHERE List.JobId =" + jobId;

                        // This block uses the same name for the check and the update. The index
                        // then moves on for the remaining list-level sheet.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List User CustomerAction", strQuery, inc);
                        inc = inc + 1;
                    }
                    if (xlexportFile.Contains("List Forms") == true)
                    {
                        // List forms form the last optional sheet. They are joined through
                        // List_uniqueId with the list's parent web, url and title first.
                        strQuery = @"SELECT List.ParentWeb, List.ParentWebUrl,List.Title as List, ListForm.TemplateName, ListForm.Id, ListForm.MobileUrl, ListForm.ServerRelativeUrl, ListForm.Type, ListForm.Url
                                              FROM List INNER JOIN ListForm ON List.uniqueId = ListForm.List_uniqueId WHERE List.JobId =" + jobId;

                        // This is the last update, so the final value of inc is 3 plus the count
                        // of optional sheets written. It is not used after this block.
                        await objXlsxFileExporter.UpdateExcelDifferentSheet("List Forms", strQuery, inc);
                        inc = inc + 1;
                    }

                    // The hyperlink pass runs after all sheets exist, so any sheet it refers to
                    // has already been written. Only scopes 0, 1 and 2 have a case. Any other
                    // scope leaves the workbook without one.
                    switch (siteScope)
                    {
                        // Scope 0 runs the farm-level hyperlink pass for this job.
                        case 0:
                            objXlsxFileExporter.FarmHyperLinks(jobId);
                            break;
                        // Scope 1 runs the web-application-level hyperlink pass for this job.
                        case 1:
                            objXlsxFileExporter.WebApplicationHyperLinks(jobId);
                            break;
                        // Scope 2 runs the site-collection-level hyperlink pass for this job.
                        case 2:
                            objXlsxFileExporter.SiteCollectionHyperLinks(jobId);
                            break;
                    }
                    // The file is opened only if it exists at the computed path. The flag alone
                    // does not start a process when no file was produced there.
                    if (File.Exists(exportGetDirectory))
                    {
                        // Opening depends on the OpenAfterCompletion delivery option read at the
                        // start of the method.
                        if (getShowFile == true)
                        {
                            // The process is started with the export path as its file name. The
                            // started process is not awaited, so the method returns without
                            // waiting for it.
                            ProcessStartInfo pi = new ProcessStartInfo(exportGetDirectory);
                            Process.Start(pi);
                        }
                    }
                }

                // This is reached both after a finished export and when export was turned off in
                // the settings.
                return true;
            }
            catch (Exception Ex)
            {
                // Only the exception message is written to the error log under the ScheduleExport
                // source. The stack trace is not logged, and the exception is not rethrown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ScheduleExport", "scheduleExport ", Ex.Message);
            }
            // This is reached only through the catch above, so a false result always means some
            // step threw.
            return false;
        }
    }
}
