/*
 * Reads the inventory records stored for the current job and writes them into a spreadsheet
 * workbook: a summary page first, then one sheet for each kind of object that has rows.
 * StartExportAsync builds one query per kind against contentdbcontext. Each query filters on
 * jobId, either on the record itself or through its parent farm, web application, site collection,
 * web or list, and projects the rows into flat view models. The method then puts the row count of
 * each non-empty kind into the shared statisticsdictionary, builds the summary page from the farm
 * data and those counts, adds the farm hyperlinks, and writes each remaining kind to its own
 * sheet. Progress goes to the optional indicator, and the counts must be recorded before the
 * summary call reads them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Data.OleDb;

namespace Pelvera.SPInsight.Core.Exporting
{
    public partial class XlsxExporter : IDisposable
    {
        /// <summary>
        /// Runs the whole export for one job. cts is a CancellationToken: it is checked once here
        /// before any query runs, then handed on to every page and sheet writer. summarydictionary
        /// passes unchanged to whichever summary builder runs. indicator may be null, so every
        /// progress call uses the null-conditional operator, and each helper gets a callback that
        /// is either a wrapper around indicator.Action or null.
        /// </summary>
        private async Task StartExportAsync(CancellationToken cts, Dictionary<string, string> summarydictionary)
        {
            // Cancellation is tested only at this point in the method; after the queries start,
            // stopping early depends on the helpers that receive cts.
            if (cts.IsCancellationRequested)
            {    
                // An early return happens before statisticsdictionary is touched or any sheet is
                // written, and it reports no progress, so a cancelled export leaves no partial
                // statistics from this method.
                return;
            }

            // Assigned only on the single-farm branch below and read nowhere else, so leaving it
            // unassigned on the other branch does no harm.
            DataTable farms_dt;
            // Except for webapplications, these sequences are deferred LINQ queries: nothing is
            // read until they are enumerated. Every Count() call and every helper that walks them
            // runs the query against the database again.
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FarmViewModel> farms;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FeatureDefinitionViewModel> featuredefinitions;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ServerViewModel> servers;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ServiceViewModel> services;
            // Farm-level and site-collection-level solutions share SolutionViewModel; the two
            // sequences differ only in which columns are filled.
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.SolutionViewModel> farmsolutions;
            // Declared as List, unlike its neighbours, because its query ends in ToList. It is
            // materialized once, and counting it later reads the stored Count instead of querying
            // again.
            List<Pelvera.SPInsight.Core.Models.ViewModels.WebApplicationViewModel> webapplications;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ContentDBViewModel> contentdatabases;
            // Web application features and site features share FeatureViewModel; one fills
            // WEBAPPLICATION and the other fills WEB.
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FeatureViewModel> webapplicationfeatures;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.SiteCollectionViewModel> sitecollections;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ListtemplateViewModel> listtemplates;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.WebtemplateViewModel> webtemplates;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.SolutionViewModel> sitecollectionsolutions;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.WebViewModel> webs;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FeatureViewModel> sitefeatures;
            // Site columns and list columns share FieldViewModel but fill different columns; see
            // the two projections below.
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel> sitecolumns;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.GroupViewModel> groups;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ContentTypeViewModel> sitecontenttypes;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.WebPartsViewModel> webparts;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ListViewModel> lists;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ContentTypeViewModel> listcontenttypes;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.FieldViewModel> listcolumns;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.EventReceiverViewModel> eventreceivers;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.UserCustomActionViewModel> usercustomactions;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ListViewViewModel> listviews;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.WorkflowAssociationViewModel> workflowassociations;
            IEnumerable<Pelvera.SPInsight.Core.Models.ViewModels.ListFormViewModel> listforms;
            #region ObjectModel->DataTable


            // Where runs before AsEnumerable, so the JobId filter is part of the database query.
            // The Select after AsEnumerable builds the view models in memory, not in SQL.
            // AsNoTracking keeps the loaded entities out of the context's change tracker, because
            // the export only reads them.
            farms = contentdbcontext.Farms.AsNoTracking()
                    .Where(f => f.JobId == this.jobId)
                    .AsEnumerable()
                    .Select(f => new FarmViewModel
                    {
                        ID = f.Id,
                        NAME = f.Name,
                        ADVANCEDSETTINGSPATH = f.AdvancedSettingsPath,
                        DATABASENAME = f.DatabaseName,
                        DATABASESERVER = f.DatabaseServer,
                        QUIESCED = f.Quiesced
                    });

            // Feature definitions are matched through their farm's JobId, not a column of their
            // own. Servers, services and farm solutions below use the same farm-based filter, so
            // all four follow the farms selected above.
            featuredefinitions = contentdbcontext.FeatureDefinitions.AsNoTracking()
                                 .Where(f => f.Farm.JobId == jobId)
                                 .AsEnumerable()
                                 .Select(f => new FeatureDefinitionViewModel
                                 {
                                     ID = f.Id,
                                     DEFINITIONID = f.DefinitionId,
                                     TITLE = f.Title,
                                     DESCRIPTION = f.Description,
                                     HIDDEN = f.Hidden,
                                     REUSABLE = f.Reusable,
                                     REQUIRESEXECUTECODEACCESS = f.RequiresExecuteCodeAccess
                                 });

            // Copies each server property across unchanged, including whether the server hosts the
            // administration web application; nothing is converted here.
            servers = contentdbcontext.Servers.AsNoTracking()
                      .Where(f => f.Farm.JobId == jobId)
                      .AsEnumerable()
                      .Select(f => new ServerViewModel
                      {
                          ID = f.Id,
                          NAME = f.Name,
                          ADDRESS = f.Address,
                          ROLE = f.Role,
                          STATUS = f.Status,
                          ISADMINISTRATIONWEBAPPLICATION = f.IsAdministrationWebApplication
                      });

            // Copies thirteen service properties straight across, from ID to CONCURRENCYLEVEL,
            // with no conversion, so the sheet shows the stored values as they are.
            services = contentdbcontext.Services.AsNoTracking()
                       .Where(f => f.Farm.JobId == jobId)
                       .AsEnumerable()
                       .Select(f => new ServiceViewModel
                       {
                           ID = f.Id,
                           NAME = f.Name,
                           TYPENAME = f.TypeName,
                           COMMONNAME = f.CommonName,
                           MEMBERNAME = f.MemberName,
                           VERSION = f.Version,
                           APPLICATIONCLASSVERSION = f.ApplicationClassVersion,
                           STATUSFROMTIMERJOB = f.StatusFromTimerJob,
                           BUILDVERSION = f.BuildVersion,
                           LASTSEARCHERROR = f.LastSearchError,
                           LASTSEARCHERRORDESCRIPTION = f.LastSearchErrorDescription,
                           STARTED = f.Started,
                           CONCURRENCYLEVEL = f.ConcurrencyLevel,
                       });

            // SITECOLLECTION stays unset here because these solutions hang off the farm rather
            // than a site collection.
            farmsolutions = contentdbcontext.FarmSolutions.AsNoTracking()
                            .Where(f => f.Farm.JobId == jobId)
                            .AsEnumerable()
                            .Select(f => new SolutionViewModel
                            {
                                ID = f.Id,
                                NAME = f.Name,
                                DEPLOYED = f.Deployed,
                                DEPLOYMENTSTATE = f.DeploymentState,
                                EXECUTECODEACCESS = f.ExecuteCodeAccess
                            });

            // The only query closed with ToList, so it runs once here and every later count reuses
            // the list. FARM is read from the Farm navigation during the in-memory Select. No
            // Include is applied, so the value depends on that navigation being available when the
            // projection runs. Every other property is copied one to one into the view model.
            webapplications =
                contentdbcontext.WebApplications.AsNoTracking()
                .Where(s => s.JobId == jobId)
                .AsEnumerable()
                .Select(
                    s =>

                    new WebApplicationViewModel
                    {
                        ID = s.Id,
                        NAME = s.Name,
                        URL = s.Url,
                        ZONE = s.Zone,
                        USESSL = s.UseSsl,
                        ADMINISTRATIONSITE = s.AdministrationSite,
                        ALLOWCOMPLETEFILECLEANUP = s.AllowCompleteFileCleanup,
                        DEFAULTZONE = s.DefaultZone,
                        ALLOWANONYMOUS = s.AllowAnonymous,
                        USESECURE = s.UseSecure,
                        USECLIENTINTEGRATION = s.UseClientIntegration,
                        PATH = s.Path,
                        PORT = s.Port,
                        FARM = s.Farm.Name,
                        ALLOWLEGACYBLOGAPI = s.AllowLegacyBlogApi,
                        ALLOWOFFICIALFILEPLANCENTER = s.AllowOfficialFilePlanCenter,
                        APPLICATIONPATH = s.ApplicationPath,
                        APPSERVERSSSERVICEPROXY = s.AppServersSsServiceProxy,
                        ASYNCDELETE = s.AsyncDelete,
                        ASYNCDELETEAUDIT = s.AsyncDeleteAudit,
                        AZURECERTIFICATES = s.AzureCertificates,
                        BACKUPRESTORETHROTTLETIME = s.BackupRestoreThrottleTime,
                        BLOCKEDEXTENSIONS = s.BlockedExtensions,
                        BLOCKFILEDOWNLOAD = s.BlockFileDownload,
                        BLOCKUNREGISTEREDCLIENTS = s.BlockUnregisteredClients,
                        BLOCKZONEUPGRADE = s.BlockZoneUpgrade,
                        BLOCKEDFILECONVERSION = s.BlockedFileConversion,
                        BROWSERFILEHANDLING = s.BrowserFileHandling,
                        COMMAPP = s.CommApp,
                        COMMSERVER = s.CommServer,
                        CONCLUSIONRATE = s.ConclusionRate,
                        CONVERSIONBATCHSIZE = s.ConversionBatchSize,
                        CONVERSIONRATE = s.ConversionRate,
                        CONVERSIONTIMEOUT = s.ConversionTimeout,
                        CRAWLTHROTTLEMODE = s.CrawlThrottleMode,
                        CREDENTIALUSAGE = s.CredentialUsage,
                        CUSTOMPERFORMANCELEVEL = s.CustomPerformanceLevel,
                        DISABLEAPPVIEWENUMERATION = s.DisableAppViewEnumeration,
                        DISABLEDINFOPATHSUBMISSIONTEMPLATES = s.DisabledInfoPathSubmissionTemplates,
                        DISABLEOOXMLFILES = s.DisableOoxmlFiles,
                        DMZSQLCREDENTIALS = s.DmzSqlCredentials,
                        ENCODEDFILESMODE = s.EncodedFilesMode,
                        ENTERPRISEPOLICIESENFORCED = s.EnterprisePoliciesEnforced,
                        ENTERPRISEPOLICIESENFORCEONNEWSITESCREATED = s.EnterprisePoliciesEnforceOnNewSitesCreated,
                        ENTERPRISEPOLICIESENFORCEONUPGRADEDSITES = s.EnterprisePoliciesEnforceOnUpgradedSites,
                        ENTERPRISEPOLICIESINPLACECHECK = s.EnterprisePoliciesInPlaceCheck,
                        ENTERPRISEPOLICIESTEMPLATESIGNATURE = s.EnterprisePoliciesTemplateSignature,
                        ENTERPRISEPOLICYTEMPLATE = s.EnterprisePolicyTemplate,
                        FILECONVERSIONPROXYADDRESS = s.FileConversionProxyAddress,
                        FILELINKAUTHENTICATIONCOOKIEEXPIRATION = s.FileLinkAuthenticationCookieExpiration,
                        FILELINKSUPPORTSMOBILEBROWSERS = s.FileLinkSupportsMobileBrowsers,
                        FORMSAUTHENTICATIONPROVIDER = s.FormsAuthenticationProvider,
                        FROZEN = s.Frozen,
                        FROZENFORMEVALUATION = s.FrozenFormEvaluation,
                        FSRPSFILECONVERSIONPROXYADDRESS = s.FsrpsFileConversionProxyAddress,
                        HIGHTRUST = s.HighTrust,
                        HTTP500ERRORISAUTHENTICAIONPROBLEM = s.Http500ErrorIsAuthenicaionProblem,
                        HTTPTHROTTLESETTINGS = s.HttpThrottleSettings,
                        INCLUDEANONYMOUSUSERINREPORT = s.IncludeAnonymousUserInReport,
                        INCLUDEUSERSECURITY = s.IncludeUserSecurity,
                        LASTCONTENTMODIFIEDDATE = s.LastContentModifiedDate,
                        LASTCONTENTMODIFIEDDATEMACHINENAME = s.LastContentModifiedDateMachineName,
                        LDAPSERVERADDRESS = s.LdapServerAddress,
                        LDAPSERVERANONYMOUSBINDDN = s.LdapServerAnonymousBindDn,
                        LDAPSERVERANONYMOUSBINDPASSWORD = s.LdapServerAnonymousBindPassword,
                        LDAPSERVERBASEDN = s.LdapServerBaseDn,
                        LDAPSERVERENABLEPASSWORDSYNC = s.LdapServerEnablePasswordSync,
                        LDAPSERVERENABLESSL = s.LdapServerEnableSsl,
                        LDAPSERVERISACTIVEDIRECTORY = s.LdapServerIsActiveDirectory,
                        LDAPSERVERPORT = s.LdapServerPort,
                        LOGSIZE = s.LogSize,
                        MAXFILESIZEFORLEGACYSECURITYTRIMMER = s.MaxFileSizeForLegacySecurityTrimmer,
                        MAXFILESIZEFORLEGACYSECURITYTRIMMERMACHINENAME = s.MaxFileSizeForLegacySecurityTrimmerMachineName,
                        MAXIMUMPOSTPIPELINEARTIFACTTASKPROCESSINGTIME = s.MaximumPostPipelineArtifactTaskProcessingTime,
                        MICROBLOGPROXYENDPOINT = s.MicroblogProxyEndpoint,
                        MOBILEADDRESS = s.MobileAddress,
                        MODIFICATIONTIME = s.ModificationTime,
                        MOREINFOPAGEURL = s.MoreInfoPageUrl,
                        NOTIFICATIONAREAWIDTH = s.NotificationAreaWidth,
                        NOTIFICATIONTEXT = s.NotificationText,
                        NTLMCACHECUSAGE = s.NtlmCacheCusage,
                        NTLMUSERCACHERANGE = s.NtlmUserCacheRange,
                        OFFICIALFILECENTERLOCATION = s.OfficialFileCenterLocation,
                        OFFICIALFILECENTERSERVICEPROXYADDRESS = s.OfficialFileCenterServiceProxyAddress,
                        OFFICIALFILEENABLED = s.OfficialFileEnabled,
                        OFFICIALFILEHOTCONFIGZONE = s.OfficialFileHotConfigZone,
                        OFFICIALFILEHOTCONFIGZONELOCATION = s.OfficialFileHotConfigZoneLocation,
                        OFFICIALFILEHOTCONFIGZONERUNNING = s.OfficialFileHotConfigZoneRunning,
                        OFFICIALFILELISVERSION = s.OfficialFileListVersion,
                        OFFICIALFILEPERSONALVIEWAVAILABLE = s.OfficialFilePersonalViewAvailable,
                        OFFICIALFILEREPORTSXMLVERSION = s.OfficialFileReportsXmlVersion,
                        OFFICIALFILEVERSION = s.OfficialFileVersion,
                        PERFORMANCELEVEL = s.PerformanceLevel,
                        PICSURL = s.PicsUrl,
                        POLICYOID = s.PolicyOID,
                        POLICYOIDPRIVACY = s.PolicyOIDPrivacy,
                        POOLSTRUCTSIZE = s.PoolStructSize,
                        PROTOCOL = s.Protocol,
                        PSRPLOGLEVEL = s.PsrpLogLevel,
                        REMAILHEARTBEAT = s.RemailHeartbeat,
                        REQUIRECLIENTAUTHENTICATIONTOPROXY = s.RequireClientAuthenticationToProxy,
                        S2STIMEOUT = s.S2STimeOut,
                        SCENARIO = s.Scenario,
                        SECURETOKENSERVICEROOTURL = s.SecureTokenServiceRootUrl,
                        SHOWWHATSNEWSWITCH = s.ShowWhatsNewSwitch,
                        SHOWWHATSNEWVERSION = s.ShowWhatsNewVersion,
                        SIGNINREDIRECTURL = s.SignInRedirectUrl,
                        SITEURLMAP = s.SiteUrlMap,
                        SITEUSEREXPIRATION = s.SiteUserExpiration,
                        SMALLFILETHROTTLECONCURRENCY = s.SmallFileThrottleConcurrency,
                        SMALLFILETHROTTLECONCURRENCYMACHINENAME = s.SmallFileThrottleConcurrencyMachineName,
                        SMALLFILETHROTTLERETRYINTERVAL = s.SmallFileThrottleRetryInterval,
                        SMALLFILETHROTTLETHRESHOLD = s.SmallFileThrottleThreshold,
                        SCRIPTTHROTTLESETTINGS = s.ScriptThrottleSettings,
                        TEMPLATEPATH = s.TemplatePath,
                        TRIMUNREGISTEREDCLIENTSPROCESSMINUTEINTERVAL = s.TrimUnregisteredClientsProcessMinuteInterval,
                        TRUSTSCOPESTRING = s.TrustScopeString,
                        UPGRADELOGGINGEXPIRES = s.UpgradeLoggingExpires,
                        UPGRADENOTIFICATIONDISABLED = s.UpgradeNotificationDisabled,
                        URLMAPS = s.UrlMaps,
                        USEADCLAIMSPICKERCONTROL = s.UseAdClaimsPickerControl,
                        USEREPORTING = s.UseReporting,
                        UTILIZEACTIVEDIRECTORY = s.UtilizeActiveDirectory,
                        USECLAIMSAUTHENTICATION = s.UseClaimsAuthentication,
                        USEDECLARATIVERECORDSMANAGEMENT = s.UseDeclarativeRecordsManagement,
                        USERDEFINEDWORKFLOWMAXIMUMINTERVAL = s.UserDefinedWorkflowMaximumInterval,
                        USERDEFINEDWORKFLOWMINIMUMINTERVAL = s.UserDefinedWorkflowMinimumInterval,
                        VERSION = s.Version,
                        VIRUSSCANNINGSERVICEPROXYADDRESS = s.VirusScanningServiceProxyAddress,
                        WEBAPPLICATIONDEFAULTQUOTATEMPLATE = s.WebApplicationDefaultQuotaTemplate,
                        WEBCONFIGEXTENDEDPROTECTION = s.WebConfigExtendedProtection,
                        WINDOWSAUTHENTICATIONMODE = s.WindowsAuthenticationMode,
                        WINDOWSAUTHENTICATIONPROVIDER = s.WindowsAuthenticationProvider,
                        APPLICATIONPOOLUSERNAME = s.ApplicationPoolUserName,
                        RECYCLEBINENABLED = s.RecycleBinEnabled,
                        SECONDSTAGERECYCLEBINQUOTA = s.SecondStageRecycleBinQuota,
                        ENABLEMINLOGONTOKENCACHE = s.EnableMinLogonTokenCache,
                        SQLDEADLOCKTIMEOUT = s.SqlDeadlockTimeout,
                        GRACEPERIOD = s.GracePeriod,
                        METHODINVOCATIONTIMEOUT = s.MethodInvocationTimeout,
                        WSSADMINLOCKDOWNMODE = s.WssAdminLockdownMode,
                        WSSADMINMAINTENANCEMODE = s.WssAdminMaintenanceMode,
                        ALTERNATEJOBSERVERS = s.AlternateJobServers
                    }
                    ).ToList();

            // Content databases are matched through their web application's JobId. WEBAPPLICATION
            // is the web application's name followed directly by its URL with no separator, so a
            // name "WA1" and a URL "U1" give "WA1U1". SERVERNAME is filled from the DatabaseServer
            // column.
            contentdatabases = contentdbcontext.ContentDatabases.AsNoTracking()
                               .Where(f => f.WebApplication.JobId == jobId)
                               .AsEnumerable()
                               .Select(f => new ContentDBViewModel
                               {
                                   ID = f.Id,
                                   NAME = f.Name,
                                   SERVERNAME = f.DatabaseServer,
                                   WEBAPPLICATION = f.WebApplication.Name + f.WebApplication.Url,
                                   MAXIMUMSITECOUNT = f.MaximumSiteCount,
                                   WARNINGSITECOUNT = f.WarningSiteCount,
                                   DISABLED = f.Disabled,
                                   CURRENTSITECOUNT = f.CurrentSiteCount,
                                   READONLY = f.ReadOnly
                               });

            // Keeps only the feature's id, its definition id and the same name-plus-URL label of
            // the owning web application that content databases use.
            webapplicationfeatures = contentdbcontext.WebApplicationFeatures.AsNoTracking()
                                     .Where(f => f.WebApplication.JobId == jobId)
                                     .AsEnumerable()
                                     .Select(f => new FeatureViewModel
                                     {
                                         ID = f.Id,
                                         DEFINITIONID = f.DefinitionId,
                                         WEBAPPLICATION = f.WebApplication.Name + f.WebApplication.Url
                                     });

            // Site collections filter on their own JobId. Like content databases, they take
            // SERVERNAME from DatabaseServer and WEBAPPLICATION from the web application's name
            // joined directly to its URL.
            sitecollections = contentdbcontext.SiteCollections.AsNoTracking()
                              .Where(f => f.JobId == jobId)
                              .AsEnumerable()
                              .Select(f => new SiteCollectionViewModel
                              {
                                  ID = f.Id,
                                  URL = f.Url,
                                  CURRRENTUSERCOUNT = f.CurrentUserCount,
                                  LASTCONTENTMODIFIEDDATE = f.LastContentModifiedDate,
                                  LOCKSTATE = f.LockState,
                                  OPERATIONSIZE = f.OperationSize,
                                  PORT = f.Port,
                                  QUOTAINVOLVED = f.QuotaInvolved,
                                  READLOCKED = f.ReadLocked,
                                  SANDBOXIDENTITY = f.SandboxIdentity,
                                  STARTINGPAGE = f.StartingPage,
                                  SERVERNAME = f.DatabaseServer,
                                  WEBAPPLICATION = f.WebApplication.Name + f.WebApplication.Url,
                                  WRITELOCKED = f.WriteLocked,
                                  STORAGEUSED = f.StorageUsed,
                                  MAXIMUMSTORAGE = f.MaximumStorage,
                                  STORAGEWARNING = f.StorageWarning
                              });

            // List templates are reached through their site collection's JobId and labelled with
            // that site collection's URL, so templates with the same name in different site
            // collections stay apart in the sheet.
            listtemplates = contentdbcontext.ListTemplates.AsNoTracking()
                            .Where(f => f.SiteCollection.JobId == jobId)
                            .AsEnumerable()
                            .Select(f => new ListtemplateViewModel
                            {
                                ID = f.Id,
                                SITECOLLECTIONURL = f.SiteCollection.Url,
                                NAME = f.Name,
                                BASETYPE = f.BaseType,
                                DESCRIPTION = f.Description,
                                DISPLAYNAME = f.DisplayName,
                                HIDDEN = f.Hidden,
                                ORDER = f.Order,
                                READONLY = f.ReadOnly,
                                TYPE = f.Type
                            });

            // Web templates use the same site-collection filter and label. Title fills both the
            // TITLE and DISPLAYNAME columns.
            webtemplates = contentdbcontext.WebTemplates.AsNoTracking()
                           .Where(f => f.SiteCollection.JobId == jobId)
                           .AsEnumerable()
                           .Select(f => new WebtemplateViewModel
                           {
                               ID = f.Id,
                               SITECOLLECTIONURL = f.SiteCollection.Url,
                               NAME = f.Name,
                               DESCRIPTION = f.Description,
                               DISPLAYNAME = f.Title,
                               ORDER = f.Order,
                               TITLE = f.Title,
                               WEBLANGUAGE = f.WebLanguage
                           });

            // The same view model as farm solutions, with SITECOLLECTION filled from the owning
            // site collection's URL so each row shows where it is deployed.
            sitecollectionsolutions = contentdbcontext.SiteCollectionSolutions.AsNoTracking()
                                      .Where(f => f.SiteCollection.JobId == jobId)
                                      .AsEnumerable()
                                      .Select(f => new SolutionViewModel
                                      {
                                          ID = f.Id,
                                          SITECOLLECTION = f.SiteCollection.Url,
                                          NAME = f.Name,
                                          DEPLOYED = f.Deployed,
                                          DEPLOYMENTSTATE = f.DeploymentState,
                                          EXECUTECODEACCESS = f.ExecuteCodeAccess
                                      });

            // Webs filter on their own JobId; this sequence feeds both the Sites statistics entry
            // and the Sites sheet.
            webs = contentdbcontext.Webs.AsNoTracking()
                   .Where(f => f.JobId == jobId)
                   .AsEnumerable()
                   .Select(f => new WebViewModel
                   {
                       ID = f.Id,
                       URL = f.Url,
                       VERSION = f.Version,
                       TITLE = f.Title,
                       DESCRIPTION = f.Description,
                       IRMENABLED = f.IrmEnabled,
                       ISROOTWEB = f.IsRootWeb,
                       SEARCHVISIBLE = f.SearchVisible,
                       UNIQUEPERMISSIONS = f.UniquePermissions,
                       INHERITSUNIQUEPERMISSIONS = f.InheritsUniquePermissions
                   });

            // Site features, site columns, groups and site content types are all matched through
            // their parent web's JobId and labelled with that web's URL.
            sitefeatures = contentdbcontext.SiteFeatures.AsNoTracking()
                           .Where(f => f.Web.JobId == jobId)
                           .AsEnumerable()
                           .Select(f => new FeatureViewModel
                           {
                               ID = f.Id,
                               DEFINITIONID = f.DefinitionId,
                               WEB = f.Web.Url
                           });

            // Only the publish flag and thumbnail are copied, besides the id and web URL; NAME and
            // LIST stay unset for site columns.
            sitecolumns = contentdbcontext.SiteColumns.AsNoTracking()
                          .Where(f => f.Web.JobId == jobId)
                          .AsEnumerable()
                          .Select(f => new FieldViewModel
                          {
                              ID = f.Id,
                              ISPUBLISHED = f.IsPublished,
                              THUMBNAIL = f.Thumbnail,
                              WEB = f.Web.Url
                          });

            // A group row holds just the id, name and owning web URL.
            groups = contentdbcontext.Groups.AsNoTracking()
                     .Where(f => f.Web.JobId == jobId)
                     .AsEnumerable()
                     .Select(f => new GroupViewModel
                     {
                         ID = f.Id,
                         NAME = f.Name,
                         WEB = f.Web.Url
                     });

            // Fills NAME and WEB; LIST is left for the list-level content types further down.
            sitecontenttypes = contentdbcontext.SiteContentTypes.AsNoTracking()
                               .Where(f => f.Web.JobId == jobId)
                               .AsEnumerable()
                               .Select(f => new ContentTypeViewModel
                               {
                                   ID = f.Id,
                                   NAME = f.Name,
                                   WEB = f.Web.Url
                               });

            // Web parts filter on their own JobId in the database but read WEB from the Web
            // navigation in memory. If Web is null when the projection runs, reading its Url
            // throws.
            webparts = contentdbcontext.WebParts.AsNoTracking()
                       .Where(f => f.JobId == jobId)
                       .AsEnumerable()
                       .Select(f => new WebPartsViewModel
                       {
                           ID = f.Id,
                           WEB = f.Web.Url
                       });

            // Lists also filter on their own JobId, and only the id and owning web URL are
            // exported for each list.
            lists = contentdbcontext.Lists.AsNoTracking()
                    .Where(f => f.JobId == jobId)
                    .AsEnumerable()
                    .Select(f => new ListViewModel
                    {
                        ID = f.Id,
                        WEB = f.Web.Url
                    });

            // Content types, columns, event receivers, custom actions, workflow associations,
            // forms and views are matched through their parent list's JobId. They are labelled
            // with the list's Title, not a URL, so lists with the same title in different webs get
            // the same label.
            listcontenttypes = contentdbcontext.ListContentTypes.AsNoTracking()
                               .Where(f => f.List.JobId == jobId)
                               .AsEnumerable()
                               .Select(f => new ContentTypeViewModel
                               {
                                   ID = f.Id,
                                   NAME = f.Name,
                                   LIST = f.List.Title
                               });

            // Reuses FieldViewModel from site columns but fills NAME and LIST instead of the
            // publish flag, thumbnail and web URL.
            listcolumns = contentdbcontext.ListColumns.AsNoTracking()
                          .Where(f => f.List.JobId == jobId)
                          .AsEnumerable()
                          .Select(f => new FieldViewModel
                          {
                              ID = f.Id,
                              NAME = f.Name,
                              LIST = f.List.Title
                          });

            // An event receiver row holds its id, name and the owning list's title.
            eventreceivers = contentdbcontext.EventReceivers.AsNoTracking()
                             .Where(f => f.List.JobId == jobId)
                             .AsEnumerable()
                             .Select(f => new EventReceiverViewModel
                             {
                                 ID = f.Id,
                                 NAME = f.Name,
                                 LIST = f.List.Title
                             });

            // Because the filter goes through f.List, a custom action with no list cannot match
            // jobId and is left out.
            usercustomactions = contentdbcontext.UserCustomActions.AsNoTracking()
                                .Where(f => f.List.JobId == jobId)
                                .AsEnumerable()
                                .Select(f => new UserCustomActionViewModel
                                {
                                    ID = f.Id,
                                    NAME = f.Name,
                                    LIST = f.List.Title
                                });

            // Exports only the association id and the owning list's title.
            workflowassociations = contentdbcontext.WorkflowAssociations.AsNoTracking()
                                   .Where(f => f.List.JobId == jobId)
                                   .AsEnumerable()
                                   .Select(f => new WorkflowAssociationViewModel
                                   {
                                       ID = f.Id,
                                       ASSOCIATIONID = f.AssociationId,
                                       LIST = f.List.Title
                                   });

            // Copies the mobile-view flag and device view of each form, plus the owning list's
            // title.
            listforms = contentdbcontext.ListForms.AsNoTracking()
                        .Where(f => f.List.JobId == jobId)
                        .AsEnumerable()
                        .Select(f => new ListFormViewModel
                        {
                            ID = f.Id,
                            ADMININCLUDEMOBILEVIEW = f.AdminIncludeMobileView,
                            DEVICEVIEW = f.DeviceView,
                            LIST = f.List.Title
                        });

            // The widest list-level projection. Default and mobile view flags, filters, sort, base
            // view, page fields and view type are copied as stored. ItemLimit and ROW_LIMIT come
            // from two different source columns.
            listviews =  
                contentdbcontext.ListViews.AsNoTracking()
                .Where(f => f.List.JobId == jobId)
                .AsEnumerable()
                .Select(f =>
                new ListViewViewModel
                {
                    ID = f.Id,
                    ItemLimit = f.ItemLimit,
                    DEFAULTVIEW = f.DefaultView,
                    FILTERS = f.Filters,
                    ROW_LIMIT = f.RowLimit,
                    SORT = f.Sort,
                    BASEVIEWID = f.BaseViewId,
                    BASETYPE = f.BaseType,
                    DISPLAYNAME = f.DisplayName,
                    MOBILEDEFAULTVIEW = f.MobileDefaultView,
                    MOBILEVIEWTYPE = f.MobileViewType,
                    VIEWTYPE=f.ViewType,
                    PAGEFIELDS=f.PageFields,
                    LIST = f.List.Title
                });


            #endregion
            // statisticsdictionary is state shared with the summary builder below. It starts with
            // a "Statistics" entry of 0, and every count must be added before that builder is
            // called.
            statisticsdictionary.Add("Statistics", 0);
            // A kind gets an entry only when it has rows, so empty kinds have no entry. The key is
            // the display text found in sptreeNodedictionary for the matching SPTreeNodeType, and
            // the value is the row count. Count() runs the query once for the test and again for
            // the value.
            if (featuredefinitions.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.FeatureDefinitions).FirstOrDefault().Value, featuredefinitions.Count());
            if (servers.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Servers).FirstOrDefault().Value, servers.Count());
            if (services.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Services).FirstOrDefault().Value, services.Count());
            // Farm solutions are recorded under the node type spelled FarmSoltuions, the name used
            // here.
            if (farmsolutions.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.FarmSoltuions).FirstOrDefault().Value, farmsolutions.Count());
            // webapplications is a List, so Count() here reads its stored count instead of
            // querying again.
            if (webapplications.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.WebApplications).FirstOrDefault().Value, webapplications.Count());
            // Content databases are recorded under the Databases node type.
            if (contentdatabases.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Databases).FirstOrDefault().Value, contentdatabases.Count());
            if (webapplicationfeatures.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.WebAppFeature).FirstOrDefault().Value, webapplicationfeatures.Count());
            if (sitecollections.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteCollections).FirstOrDefault().Value, sitecollections.Count());
            // Web templates are recorded under the SiteTemplates node, matching the "Site
            // Templates" sheet written later.
            if (webtemplates.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteTemplates).FirstOrDefault().Value, webtemplates.Count());
            if (listtemplates.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.ListTemplates).FirstOrDefault().Value, listtemplates.Count());
            // Site collection solutions are recorded under the Solutions node; farm solutions have
            // their own entry above.
            if (sitecollectionsolutions.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Solutions).FirstOrDefault().Value, sitecollectionsolutions.Count());
            // Webs are recorded under the Sites node.
            if (webs.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Sites).FirstOrDefault().Value, webs.Count());
            if (sitefeatures.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteFeature).FirstOrDefault().Value, sitefeatures.Count());
            if (sitecolumns.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteColumns).FirstOrDefault().Value, sitecolumns.Count());
            if (groups.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Groups).FirstOrDefault().Value, groups.Count());
            if (sitecontenttypes.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SiteContentType).FirstOrDefault().Value, sitecontenttypes.Count());
            // Web parts are counted here under the WebPart node, before lists.
            if (webparts.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.WebPart).FirstOrDefault().Value, webparts.Count());
            if (lists.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.Lists).FirstOrDefault().Value, lists.Count());
            if (listcontenttypes.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.ListContentType).FirstOrDefault().Value, listcontenttypes.Count());
            if (listcolumns.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.ListColumns).FirstOrDefault().Value, listcolumns.Count());
            if (eventreceivers.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.EventReceiver).FirstOrDefault().Value, eventreceivers.Count());
            // List views are recorded before workflow associations, custom actions and forms,
            // which is not the order the queries were built in.
            if (listviews.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.ListView).FirstOrDefault().Value, listviews.Count());
            // Workflow associations are recorded under the SharePointWorkFlow node type.
            if (workflowassociations.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.SharePointWorkFlow).FirstOrDefault().Value, workflowassociations.Count());
            if (usercustomactions.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.UserCustomAction).FirstOrDefault().Value, usercustomactions.Count());
            // List forms are the last entry; all counts are in place before the summary step.
            if (listforms.Count() > 0)
                statisticsdictionary.Add(sptreeNodedictionary.Where(s => s.Key == SPTreeNodeType.ListForms).FirstOrDefault().Value, listforms.Count());
            
            // Only exactly one farm takes the first branch. Both sides of the single & are
            // evaluated, so the farm query runs twice for the test. With one farm, 1 > 0 and 1 <=
            // 1 both hold. With zero or two farms, one side fails and the else branch writes the
            // farms through CreateExcelDocument as a plain table. Both branches get the same
            // statistics, summarydictionary, callback and token.
            if (farms.Count() > 0 & farms.Count() <= 1)
            {
                // ToList materializes the single farm before GenerateTransposedTable reshapes it
                // into farms_dt for the summary page.
                farms_dt = GenerateTransposedTable(farms.ToList());
                // CreateDataReader gives a forward-only reader over farms_dt, which the summary
                // builder consumes.
                DataTableReader Farms_Summary = farms_dt.CreateDataReader();
                // Awaited, so the summary page is complete before the hyperlinks and detail sheets
                // are added. The callback forwards each message to indicator.Action, or is null
                // when there is no indicator.
                await CreateSummaryPage("Summary", Farms_Summary,
                    statisticsdictionary, summarydictionary, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                // Progress reaches 10 only on this branch; the else branch reports no farm
                // progress.
                indicator?.OverallProgressValue(10);
                indicator?.Action("Farms Added");
            }
            else

                CreateExcelDocument<FarmViewModel>("Summary",
                    farms, statisticsdictionary, summarydictionary, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null, cts);

            // Called on both branches, after the summary step and before any detail sheet is
            // written.
            FarmHyperLinks();

            #region UpdateExcelSheet
            // Each non-empty kind goes to its own named sheet. The integer passed to
            // UpdateExcelDifferentSheet runs from 2 upward in the calls below, and a skipped kind
            // simply leaves its number unused.
            if (featuredefinitions.Count() > 0)
            {
                // Feature definitions are the first detail sheet, numbered 2, and move progress to
                // 20.
                UpdateExcelDifferentSheet<FeatureDefinitionViewModel>("Feature Definitions",
                    featuredefinitions, 2, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(20);
                indicator?.Action("Feature Definitions Added");
            }


            // Servers are sheet 3; progress moves to 30 only when this sheet is written.
            if (servers.Count() > 0)
            {
                UpdateExcelDifferentSheet<ServerViewModel>("Servers", servers, 3, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(30);
                indicator?.Action("Servers Added");
            }

            // Services are sheet 4; progress moves to 40 only when there are services.
            if (services.Count() > 0)
            {
                UpdateExcelDifferentSheet<ServiceViewModel>("Services", services, 4, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(40);
                indicator?.Action("Services Added");
            }


            // Farm solutions are written as sheet 5 but report no progress value or message.
            if (farmsolutions.Count() > 0)
            {
                UpdateExcelDifferentSheet<SolutionViewModel>("Farm Solutions", farmsolutions, 5, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Uses the List's Count property rather than LINQ Count(), since webapplications is
            // already materialized.
            if (webapplications.Count > 0)
            {
                // Web applications are sheet 6, the widest sheet, with every property of the large
                // projection above; progress moves to 50.
                UpdateExcelDifferentSheet<WebApplicationViewModel>("Web Applications", webapplications, 6, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(50);
                indicator?.Action("Web Applications Added");
            }
            // Content databases are sheet 7; progress steps by 5 to 55, the only half step in the
            // sequence.
            if (contentdatabases.Count() > 0)
            {
                UpdateExcelDifferentSheet<ContentDBViewModel>("Content DataBases", contentdatabases, 7, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(55);
                indicator?.Action("Content DataBases Added");
            }

            // Web application features are sheet 8 and update no progress.
            if (webapplicationfeatures.Count() > 0)
            {
                UpdateExcelDifferentSheet<FeatureViewModel>("Web Application Features", webapplicationfeatures, 8, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Site collections are sheet 9 and move progress to 60.
            if (sitecollections.Count() > 0)
            {
                UpdateExcelDifferentSheet<SiteCollectionViewModel>("Site Collections", sitecollections, 9, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(60);
                indicator?.Action("Site Collections Added");
            }

            // Web templates go to the "Site Templates" sheet as number 10, without a progress
            // update.
            if (webtemplates.Count() > 0)
            {
                UpdateExcelDifferentSheet<WebtemplateViewModel>("Site Templates", webtemplates, 10, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Webs go to the "Sites" sheet as number 11 and move progress to 70.
            if (webs.Count() > 0)
            {
                UpdateExcelDifferentSheet<WebViewModel>("Sites", webs, 11, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(70);
                indicator?.Action("Sites Added");
            }

            // Site features are sheet 12 and report no progress.
            if (sitefeatures.Count() > 0)
            {
                UpdateExcelDifferentSheet<FeatureViewModel>("Site Features", sitefeatures, 12, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Site columns are sheet 13 and move progress to 80.
            if (sitecolumns.Count() > 0)
            {
                UpdateExcelDifferentSheet<FieldViewModel>("Site Columns", sitecolumns, 13, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(80);
                indicator?.Action("Site Columns Added");
            }

            // Groups are sheet 14 and report no progress.
            if (groups.Count() > 0)
            {
                UpdateExcelDifferentSheet<GroupViewModel>("Groups", groups, 14, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Site content types are sheet 15 and report no progress.
            if (sitecontenttypes.Count() > 0)
            {
                UpdateExcelDifferentSheet<ContentTypeViewModel>("Site Content Types", sitecontenttypes, 15, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Web parts are written before the list sheets but passed 22, the highest number used
            // here, while Lists and Libraries after them get 16. The numbers do not follow call
            // order.
            if (webparts.Count() > 0)
            {
                UpdateExcelDifferentSheet<WebPartsViewModel>("Web Parts", webparts, 22, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // Lists go to "Lists and Libraries" as number 16, without a progress update.
            if (lists.Count() > 0)
            {
                UpdateExcelDifferentSheet<ListViewModel>("Lists and Libraries", lists, 16, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // List content types are sheet 17 and report no progress.
            if (listcontenttypes.Count() > 0)
            {
                UpdateExcelDifferentSheet<ContentTypeViewModel>("List Content Types", listcontenttypes, 17, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // List columns are sheet 18 and move progress to 90, the last step before completion.
            if (listcolumns.Count() > 0)
            {
                UpdateExcelDifferentSheet<FieldViewModel>("List Columns", listcolumns, 18, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
                indicator?.OverallProgressValue(90);
                indicator?.Action("List Columns Added");
            }

            // Event receivers are sheet 19, written under the sheet name spelled "List Event
            // Recievers".
            if (eventreceivers.Count() > 0)
            {
                UpdateExcelDifferentSheet<EventReceiverViewModel>("List Event Recievers", eventreceivers, 19, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }

            // List forms are sheet 20, written before list views even though the statistics listed
            // views first.
            if (listforms.Count() > 0)
            {
                UpdateExcelDifferentSheet<ListFormViewModel>("List Forms", listforms, 20, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }
            // List views are sheet 21, the last sheet written.
            if (listviews.Count() > 0)
            {
                UpdateExcelDifferentSheet<ListViewViewModel>("List Views", listviews, 21, cts, indicator != null ? (Action<string>)(str => indicator.Action(str)) : null);
            }
            #endregion

            // Reached whenever the method was not cancelled at the start and no helper threw, even
            // if every kind was empty and only the summary step ran. Progress then ends at 100
            // with a completion message.
            indicator?.OverallProgressValue(100);
            indicator?.Action("Export Completed");
        }

    }
}
