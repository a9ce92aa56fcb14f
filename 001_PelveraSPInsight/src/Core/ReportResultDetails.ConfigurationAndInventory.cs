#region using ...

using System.Linq;
using System.ServiceModel;

using Pelvera.DockitSPMgr.Core;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;
using Pelvera.SPInsight.Core.Models.ViewModels.AuditReports;
using Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports;
using Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;

#endregion


namespace Pelvera.SPInsight.Core
{
    public partial class ReportResultDetails
    {

        /// <summary>
        /// Create ReportCheckedOutDocumentsLibraryOnlyView from ReportCheckedOutDocumentsLibraryOnly.
        /// </summary>
        /// <param name="m">Model of type ReportCheckedOutDocumentsLibraryOnly</param>
        /// <returns>ReportCheckedOutDocumentsLibraryOnlyView</returns>

        private static ReportCheckedOutDocumentsLibraryOnlyView ToCheckedOutDocumentsLibraryOnlyView(ReportCheckedOutDocumentsLibraryOnly m)
        {
            // The record goes to the view constructor unchecked, so a null record reaches that
            // constructor as is. All field mapping lives in the view types, which is why every
            // converter here is a one-line static method that reads no instance state.
            return new ReportCheckedOutDocumentsLibraryOnlyView(m);
        }
        /// <summary>
        /// Check whether ReportFarmFeatures belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportFarmFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsFarmFeaturesOfJob(ReportFarmFeatures m)
        {
            // Every filter in this class keeps a record only when its job id equals nyeizZ. The
            // filters are instance methods for that reason alone, since they must read nyeizZ; the
            // converters are static because they need nothing from the instance.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportFarmFeaturesView from ReportFarmFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportFarmFeatures</param>
        /// <returns>ReportFarmFeaturesView</returns>

        private static ReportFarmFeaturesView ToFarmFeaturesView(ReportFarmFeatures m)
        {
            // The same record type can feed more than one view, such as this one and the site- and
            // web-application-level views. Which view is built is decided by the caller, not by
            // the record.
            return new ReportFarmFeaturesView(m);
        }
        /// <summary>
        /// Check whether ReportLastDeletedItems belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportLastDeletedItems</param>
        /// <returns>True if the job id matches</returns>

        private bool IsLastDeletedItemsOfJob(ReportLastDeletedItems m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportLastDeletedItemsView from ReportLastDeletedItems.
        /// </summary>
        /// <param name="m">Model of type ReportLastDeletedItems</param>
        /// <returns>ReportLastDeletedItemsView</returns>

        private static ReportLastDeletedItemsView ToLastDeletedItemsView(ReportLastDeletedItems m)
        {
            return new ReportLastDeletedItemsView(m);
        }
        /// <summary>
        /// Check whether ReportLastModifiedItems belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportLastModifiedItems</param>
        /// <returns>True if the job id matches</returns>

        private bool IsLastModifiedItemsOfJob(ReportLastModifiedItems m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportLastModifiedItemsView from ReportLastModifiedItems.
        /// </summary>
        /// <param name="m">Model of type ReportLastModifiedItems</param>
        /// <returns>ReportLastModifiedItemsView</returns>

        private static ReportLastModifiedItemsView ToLastModifiedItemsView(ReportLastModifiedItems m)
        {
            return new ReportLastModifiedItemsView(m);
        }
        /// <summary>
        /// Check whether ReportNewlyAddedItems belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportNewlyAddedItems</param>
        /// <returns>True if the job id matches</returns>

        private bool IsNewlyAddedItemsOfJob(ReportNewlyAddedItems m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportNewlyAddedItemsView from ReportNewlyAddedItems.
        /// </summary>
        /// <param name="m">Model of type ReportNewlyAddedItems</param>
        /// <returns>ReportNewlyAddedItemsView</returns>

        private static ReportNewlyAddedItemsView ToNewlyAddedItemsView(ReportNewlyAddedItems m)
        {
            return new ReportNewlyAddedItemsView(m);
        }
        /// <summary>
        /// Check whether ReportSandboxedSolutions belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSandboxedSolutions</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSandboxedSolutionsOfJob(ReportSandboxedSolutions m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSandboxedSolutionsView from ReportSandboxedSolutions.
        /// </summary>
        /// <param name="m">Model of type ReportSandboxedSolutions</param>
        /// <returns>ReportSandboxedSolutionsView</returns>

        private static ReportSandboxedSolutionsView ToSandboxedSolutionsView(ReportSandboxedSolutions m)
        {
            return new ReportSandboxedSolutionsView(m);
        }
        /// <summary>
        /// Check whether ReportSiteCollectionFeatures belongs to the current job (2007 view).
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteCollectionFeatures2007OfJob(ReportSiteCollectionFeatures m)
        {
            // This has the same test as IsSiteCollectionFeaturesOfJob. The two are kept apart so
            // each pairs with its own converter, here the 2007 view.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteCollectionFeaturesView2007 from ReportSiteCollectionFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionFeatures</param>
        /// <returns>ReportSiteCollectionFeaturesView2007</returns>

        private static ReportSiteCollectionFeaturesView2007 ToSiteCollectionFeaturesView2007(ReportSiteCollectionFeatures m)
        {
            // The record type is the same as for ToSiteCollectionFeaturesView; only the view class
            // differs.
            return new ReportSiteCollectionFeaturesView2007(m);
        }
        /// <summary>
        /// Check whether ReportSiteCollectionFeatures belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteCollectionFeaturesOfJob(ReportSiteCollectionFeatures m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteCollectionFeaturesView from ReportSiteCollectionFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionFeatures</param>
        /// <returns>ReportSiteCollectionFeaturesView</returns>

        private static ReportSiteCollectionFeaturesView ToSiteCollectionFeaturesView(ReportSiteCollectionFeatures m)
        {
            return new ReportSiteCollectionFeaturesView(m);
        }
        /// <summary>
        /// Check whether ReportSiteFeatures belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteFeaturesOfJob(ReportSiteFeatures m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteFeaturesView from ReportSiteFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportSiteFeatures</param>
        /// <returns>ReportSiteFeaturesView</returns>

        private static ReportSiteFeaturesView ToSiteFeaturesView(ReportSiteFeatures m)
        {
            return new ReportSiteFeaturesView(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationFeatures belongs to the current job (2007 view).
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationFeatures2007OfJob(ReportWebApplicationFeatures m)
        {
            // This has the same test as IsWebApplicationFeaturesOfJob, paired here with the 2007
            // view converter.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationFeaturesView2007 from ReportWebApplicationFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationFeatures</param>
        /// <returns>ReportWebApplicationFeaturesView2007</returns>

        private static ReportWebApplicationFeaturesView2007 ToWebApplicationFeaturesView2007(ReportWebApplicationFeatures m)
        {
            return new ReportWebApplicationFeaturesView2007(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationFeatures belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationFeatures</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationFeaturesOfJob(ReportWebApplicationFeatures m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationFeaturesView from ReportWebApplicationFeatures.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationFeatures</param>
        /// <returns>ReportWebApplicationFeaturesView</returns>

        private static ReportWebApplicationFeaturesView ToWebApplicationFeaturesView(ReportWebApplicationFeatures m)
        {
            return new ReportWebApplicationFeaturesView(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationUserPermissions belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationUserPermissions</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationUserPermissionsOfJob(ReportWebApplicationUserPermissions m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationUserPermissionsView from ReportWebApplicationUserPermissions.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationUserPermissions</param>
        /// <returns>ReportWebApplicationUserPermissionsView</returns>

        private static ReportWebApplicationUserPermissionsView ToWebApplicationUserPermissionsView(ReportWebApplicationUserPermissions m)
        {
            return new ReportWebApplicationUserPermissionsView(m);
        }
        /// <summary>
        /// Check whether ReportWebPartPagesSecurity belongs to the current job (2007 view).
        /// </summary>
        /// <param name="m">Model of type ReportWebPartPagesSecurity</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebPartPagesSecurity2007OfJob(ReportWebPartPagesSecurity m)
        {
            // This has the same test as IsWebPartPagesSecurityOfJob, paired here with the 2007
            // view converter.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebPartPagesSecurityView2007 from ReportWebPartPagesSecurity.
        /// </summary>
        /// <param name="m">Model of type ReportWebPartPagesSecurity</param>
        /// <returns>ReportWebPartPagesSecurityView2007</returns>

        private static ReportWebPartPagesSecurityView2007 ToWebPartPagesSecurityView2007(ReportWebPartPagesSecurity m)
        {
            return new ReportWebPartPagesSecurityView2007(m);
        }
        /// <summary>
        /// Check whether ReportWebPartPagesSecurity belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebPartPagesSecurity</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebPartPagesSecurityOfJob(ReportWebPartPagesSecurity m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebPartPagesSecurityView from ReportWebPartPagesSecurity.
        /// </summary>
        /// <param name="m">Model of type ReportWebPartPagesSecurity</param>
        /// <returns>ReportWebPartPagesSecurityView</returns>

        private static ReportWebPartPagesSecurityView ToWebPartPagesSecurityView(ReportWebPartPagesSecurity m)
        {
            return new ReportWebPartPagesSecurityView(m);
        }
        /// <summary>
        /// Check whether ReportAlternateAccessMappings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportAlternateAccessMappings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsAlternateAccessMappingsOfJob(ReportAlternateAccessMappings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportAlternateAccessMappingsView from ReportAlternateAccessMappings.
        /// </summary>
        /// <param name="m">Model of type ReportAlternateAccessMappings</param>
        /// <returns>ReportAlternateAccessMappingsView</returns>

        private static ReportAlternateAccessMappingsView ToAlternateAccessMappingsView(ReportAlternateAccessMappings m)
        {
            return new ReportAlternateAccessMappingsView(m);
        }
        /// <summary>
        /// Check whether ReportAlternateAccessMappingsExternalResource belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportAlternateAccessMappingsExternalResource</param>
        /// <returns>True if the job id matches</returns>

        private bool IsAlternateAccessMappingsExternalResourceOfJob(ReportAlternateAccessMappingsExternalResource m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportAlternateAccessMappingsExternalResourceView from ReportAlternateAccessMappingsExternalResource.
        /// </summary>
        /// <param name="m">Model of type ReportAlternateAccessMappingsExternalResource</param>
        /// <returns>ReportAlternateAccessMappingsExternalResourceView</returns>

        private static ReportAlternateAccessMappingsExternalResourceView ToAlternateAccessMappingsExternalResourceView(ReportAlternateAccessMappingsExternalResource m)
        {
            return new ReportAlternateAccessMappingsExternalResourceView(m);
        }
        /// <summary>
        /// Check whether ReportDataRetrievalSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportDataRetrievalSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsDataRetrievalSettingsOfJob(ReportDataRetrievalSettings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportDataRetrievalSettingsView from ReportDataRetrievalSettings.
        /// </summary>
        /// <param name="m">Model of type ReportDataRetrievalSettings</param>
        /// <returns>ReportDataRetrievalSettingsView</returns>

        private static ReportDataRetrievalSettingsView ToDataRetrievalSettingsView(ReportDataRetrievalSettings m)
        {
            return new ReportDataRetrievalSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportListGeneralSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportListGeneralSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsListGeneralSettingsOfJob(ReportListGeneralSettings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportListGeneralSettingsView from ReportListGeneralSettings.
        /// </summary>
        /// <param name="m">Model of type ReportListGeneralSettings</param>
        /// <returns>ReportListGeneralSettingsView</returns>

        private static ReportListGeneralSettingsView ToListGeneralSettingsView(ReportListGeneralSettings m)
        {
            return new ReportListGeneralSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportListTemplates belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportListTemplates</param>
        /// <returns>True if the job id matches</returns>

        private bool IsListTemplatesOfJob(ReportListTemplates m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportListTemplatesView from ReportListTemplates.
        /// </summary>
        /// <param name="m">Model of type ReportListTemplates</param>
        /// <returns>ReportListTemplatesView</returns>

        private static ReportListTemplatesView ToListTemplatesView(ReportListTemplates m)
        {
            return new ReportListTemplatesView(m);
        }
        /// <summary>
        /// Check whether ReportManagedPaths belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportManagedPaths</param>
        /// <returns>True if the job id matches</returns>

        private bool IsManagedPathsOfJob(ReportManagedPaths m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportManagedPathsView from ReportManagedPaths.
        /// </summary>
        /// <param name="m">Model of type ReportManagedPaths</param>
        /// <returns>ReportManagedPathsView</returns>

        private static ReportManagedPathsView ToManagedPathsView(ReportManagedPaths m)
        {
            return new ReportManagedPathsView(m);
        }
        /// <summary>
        /// Check whether ReportSiteCollectionWorkflowTemplates belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionWorkflowTemplates</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteCollectionWorkflowTemplatesOfJob(ReportSiteCollectionWorkflowTemplates m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteCollectionWorkflowTemplatesView from ReportSiteCollectionWorkflowTemplates.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionWorkflowTemplates</param>
        /// <returns>ReportSiteCollectionWorkflowTemplatesView</returns>

        private static ReportSiteCollectionWorkflowTemplatesView ToSiteCollectionWorkflowTemplatesView(ReportSiteCollectionWorkflowTemplates m)
        {
            return new ReportSiteCollectionWorkflowTemplatesView(m);
        }
        /// <summary>
        /// Check whether ReportSiteColumns belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteColumns</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteColumnsOfJob(ReportSiteColumns m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteColumnsView from ReportSiteColumns.
        /// </summary>
        /// <param name="m">Model of type ReportSiteColumns</param>
        /// <returns>ReportSiteColumnsView</returns>

        private static ReportSiteColumnsView ToSiteColumnsView(ReportSiteColumns m)
        {
            return new ReportSiteColumnsView(m);
        }
        /// <summary>
        /// Check whether ReportSiteContentTypes belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteContentTypes</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteContentTypesOfJob(ReportSiteContentTypes m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteContentTypesView from ReportSiteContentTypes.
        /// </summary>
        /// <param name="m">Model of type ReportSiteContentTypes</param>
        /// <returns>ReportSiteContentTypesView</returns>

        private static ReportSiteContentTypesView ToSiteContentTypesView(ReportSiteContentTypes m)
        {
            return new ReportSiteContentTypesView(m);
        }
        /// <summary>
        /// Check whether ReportSiteSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteSettingsOfJob(ReportSiteSettings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteSettingsView from ReportSiteSettings.
        /// </summary>
        /// <param name="m">Model of type ReportSiteSettings</param>
        /// <returns>ReportSiteSettingsView</returns>

        private static ReportSiteSettingsView ToSiteSettingsView(ReportSiteSettings m)
        {
            return new ReportSiteSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportSiteTemplates belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteTemplates</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteTemplatesOfJob(ReportSiteTemplates m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteTemplatesView from ReportSiteTemplates.
        /// </summary>
        /// <param name="m">Model of type ReportSiteTemplates</param>
        /// <returns>ReportSiteTemplatesView</returns>

        private static ReportSiteTemplatesView ToSiteTemplatesView(ReportSiteTemplates m)
        {
            return new ReportSiteTemplatesView(m);
        }
        /// <summary>
        /// Check whether ReportSiteWorkflows belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteWorkflows</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteWorkflowsOfJob(ReportSiteWorkflows m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteWorkflowsView from ReportSiteWorkflows.
        /// </summary>
        /// <param name="m">Model of type ReportSiteWorkflows</param>
        /// <returns>ReportSiteWorkflowsView</returns>

        private static ReportSiteWorkflowsView ToSiteWorkflowsView(ReportSiteWorkflows m)
        {
            return new ReportSiteWorkflowsView(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationEmailSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationEmailSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationEmailSettingsOfJob(ReportWebApplicationEmailSettings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationEmailSettingsView from ReportWebApplicationEmailSettings.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationEmailSettings</param>
        /// <returns>ReportWebApplicationEmailSettingsView</returns>

        private static ReportWebApplicationEmailSettingsView ToWebApplicationEmailSettingsView(ReportWebApplicationEmailSettings m)
        {
            return new ReportWebApplicationEmailSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationGeneralSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationGeneralSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationGeneralSettingsOfJob(ReportWebApplicationGeneralSettings m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationGeneralSettingsView from ReportWebApplicationGeneralSettings.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationGeneralSettings</param>
        /// <returns>ReportWebApplicationGeneralSettingsView</returns>

        private static ReportWebApplicationGeneralSettingsView ToWebApplicationGeneralSettingsView(ReportWebApplicationGeneralSettings m)
        {
            return new ReportWebApplicationGeneralSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportConfigWebParts belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportConfigWebParts</param>
        /// <returns>True if the job id matches</returns>

        private bool IsConfigWebPartsOfJob(ReportConfigWebParts m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebPartsView from ReportConfigWebParts.
        /// </summary>
        /// <param name="m">Model of type ReportConfigWebParts</param>
        /// <returns>ReportWebPartsView</returns>

        private static ReportWebPartsView ToWebPartsView(ReportConfigWebParts m)
        {
            // The data model is ReportConfigWebParts but the view is ReportWebPartsView. The name
            // of this converter follows the view.
            return new ReportWebPartsView(m);
        }
        /// <summary>
        /// Check whether ReportBlockedFileTypes belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportBlockedFileTypes</param>
        /// <returns>True if the job id matches</returns>

        private bool IsBlockedFileTypesOfJob(ReportBlockedFileTypes m)
        {
            // This model exposes its job id as jobID, not jobId as most others here do. The member
            // name must match the model exactly, so copying a neighbouring filter without
            // adjusting the casing will not compile.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportBlockedFileTypesView from ReportBlockedFileTypes.
        /// </summary>
        /// <param name="m">Model of type ReportBlockedFileTypes</param>
        /// <returns>ReportBlockedFileTypesView</returns>

        private static ReportBlockedFileTypesView ToBlockedFileTypesView(ReportBlockedFileTypes m)
        {
            return new ReportBlockedFileTypesView(m);
        }
        /// <summary>
        /// Check whether ReportRegionalSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportRegionalSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsRegionalSettingsOfJob(ReportRegionalSettings m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportRegionalSettingsView from ReportRegionalSettings.
        /// </summary>
        /// <param name="m">Model of type ReportRegionalSettings</param>
        /// <returns>ReportRegionalSettingsView</returns>

        private static ReportRegionalSettingsView ToRegionalSettingsView(ReportRegionalSettings m)
        {
            return new ReportRegionalSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportResourceThrottlingSettings belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportResourceThrottlingSettings</param>
        /// <returns>True if the job id matches</returns>

        private bool IsResourceThrottlingSettingsOfJob(ReportResourceThrottlingSettings m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportResourceThrottlingSettingsView from ReportResourceThrottlingSettings.
        /// </summary>
        /// <param name="m">Model of type ReportResourceThrottlingSettings</param>
        /// <returns>ReportResourceThrottlingSettingsView</returns>

        private static ReportResourceThrottlingSettingsView ToResourceThrottlingSettingsView(ReportResourceThrottlingSettings m)
        {
            return new ReportResourceThrottlingSettingsView(m);
        }
        /// <summary>
        /// Check whether ReportSelfServiceSiteManagement belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSelfServiceSiteManagement</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSelfServiceSiteManagementOfJob(ReportSelfServiceSiteManagement m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportSelfServiceSiteManagementView from ReportSelfServiceSiteManagement.
        /// </summary>
        /// <param name="m">Model of type ReportSelfServiceSiteManagement</param>
        /// <returns>ReportSelfServiceSiteManagementView</returns>

        private static ReportSelfServiceSiteManagementView ToSelfServiceSiteManagementView(ReportSelfServiceSiteManagement m)
        {
            return new ReportSelfServiceSiteManagementView(m);
        }
        /// <summary>
        /// Check whether ReportSharePointDesignerSettingsSiteCollectionLevel belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointDesignerSettingsSiteCollectionLevel</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSharePointDesignerSettingsSiteCollectionLevelOfJob(ReportSharePointDesignerSettingsSiteCollectionLevel m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportSharePointDesignerSettingsSiteCollectionLevelView from ReportSharePointDesignerSettingsSiteCollectionLevel.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointDesignerSettingsSiteCollectionLevel</param>
        /// <returns>ReportSharePointDesignerSettingsSiteCollectionLevelView</returns>

        private static ReportSharePointDesignerSettingsSiteCollectionLevelView ToSharePointDesignerSettingsSiteCollectionLevelView(ReportSharePointDesignerSettingsSiteCollectionLevel m)
        {
            return new ReportSharePointDesignerSettingsSiteCollectionLevelView(m);
        }
        /// <summary>
        /// Check whether ReportSharePointDesignerSettingsWebApplicationLevel belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointDesignerSettingsWebApplicationLevel</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSharePointDesignerSettingsWebApplicationLevelOfJob(ReportSharePointDesignerSettingsWebApplicationLevel m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportSharePointDesignerSettingsWebApplicationLevelView from ReportSharePointDesignerSettingsWebApplicationLevel.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointDesignerSettingsWebApplicationLevel</param>
        /// <returns>ReportSharePointDesignerSettingsWebApplicationLevelView</returns>

        private static ReportSharePointDesignerSettingsWebApplicationLevelView ToSharePointDesignerSettingsWebApplicationLevelView(ReportSharePointDesignerSettingsWebApplicationLevel m)
        {
            return new ReportSharePointDesignerSettingsWebApplicationLevelView(m);
        }
        /// <summary>
        /// Check whether ReportSiteCollectionQuotasAndLocks belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionQuotasAndLocks</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteCollectionQuotasAndLocksOfJob(ReportSiteCollectionQuotasAndLocks m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteCollectionQuotasAndLocksView from ReportSiteCollectionQuotasAndLocks.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionQuotasAndLocks</param>
        /// <returns>ReportSiteCollectionQuotasAndLocksView</returns>

        private static ReportSiteCollectionQuotasAndLocksView ToSiteCollectionQuotasAndLocksView(ReportSiteCollectionQuotasAndLocks m)
        {
            return new ReportSiteCollectionQuotasAndLocksView(m);
        }
        /// <summary>
        /// Check whether ReportWebApplicationUseConfirmationAndDeletion belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationUseConfirmationAndDeletion</param>
        /// <returns>True if the job id matches</returns>

        private bool IsWebApplicationUseConfirmationAndDeletionOfJob(ReportWebApplicationUseConfirmationAndDeletion m)
        {
            // This model also uses the jobID spelling.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportWebApplicationUseConfirmationAndDeletionView from ReportWebApplicationUseConfirmationAndDeletion.
        /// </summary>
        /// <param name="m">Model of type ReportWebApplicationUseConfirmationAndDeletion</param>
        /// <returns>ReportWebApplicationUseConfirmationAndDeletionView</returns>

        private static ReportWebApplicationUseConfirmationAndDeletionView ToWebApplicationUseConfirmationAndDeletionView(ReportWebApplicationUseConfirmationAndDeletion m)
        {
            return new ReportWebApplicationUseConfirmationAndDeletionView(m);
        }
        /// <summary>
        /// Check whether ReportSiteInventory belongs to the current job (2007 view).
        /// </summary>
        /// <param name="m">Model of type ReportSiteInventory</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteInventory2007OfJob(ReportSiteInventory m)
        {
            // This has the same test as IsSiteInventoryOfJob, paired here with the 2007 view model
            // converter.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteInventoryViewModel2007 from ReportSiteInventory.
        /// </summary>
        /// <param name="m">Model of type ReportSiteInventory</param>
        /// <returns>ReportSiteInventoryViewModel2007</returns>

        private static ReportSiteInventoryViewModel2007 ToSiteInventoryViewModel2007(ReportSiteInventory m)
        {
            // The inventory views are named ViewModel rather than View, and the converter names
            // follow that.
            return new ReportSiteInventoryViewModel2007(m);
        }
        /// <summary>
        /// Check whether ReportSiteInventory belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteInventory</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteInventoryOfJob(ReportSiteInventory m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteInventoryViewModel from ReportSiteInventory.
        /// </summary>
        /// <param name="m">Model of type ReportSiteInventory</param>
        /// <returns>ReportSiteInventoryViewModel</returns>

        private static ReportSiteInventoryViewModel ToSiteInventoryViewModel(ReportSiteInventory m)
        {
            return new ReportSiteInventoryViewModel(m);
        }
        /// <summary>
        /// Check whether ReportListInventory belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportListInventory</param>
        /// <returns>True if the job id matches</returns>

        private bool IsListInventoryOfJob(ReportListInventory m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportListInventoryViewModel from ReportListInventory.
        /// </summary>
        /// <param name="m">Model of type ReportListInventory</param>
        /// <returns>ReportListInventoryViewModel</returns>

        private static ReportListInventoryViewModel ToListInventoryViewModel(ReportListInventory m)
        {
            return new ReportListInventoryViewModel(m);
        }
        /// <summary>
        /// Check whether ReportSiteCollectionInventory belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionInventory</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSiteCollectionInventoryOfJob(ReportSiteCollectionInventory m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSiteCollectionInventoryViewModel from ReportSiteCollectionInventory.
        /// </summary>
        /// <param name="m">Model of type ReportSiteCollectionInventory</param>
        /// <returns>ReportSiteCollectionInventoryViewModel</returns>

        private static ReportSiteCollectionInventoryViewModel ToSiteCollectionInventoryViewModel(ReportSiteCollectionInventory m)
        {
            return new ReportSiteCollectionInventoryViewModel(m);
        }
        /// <summary>
        /// Check whether ReportListItemInventory belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportListItemInventory</param>
        /// <returns>True if the job id matches</returns>

        private bool IsListItemInventoryOfJob(ReportListItemInventory m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportListItemInventoryViewModel from ReportListItemInventory.
        /// </summary>
        /// <param name="m">Model of type ReportListItemInventory</param>
        /// <returns>ReportListItemInventoryViewModel</returns>

        private static ReportListItemInventoryViewModel ToListItemInventoryViewModel(ReportListItemInventory m)
        {
            return new ReportListItemInventoryViewModel(m);
        }
        /// <summary>
        /// Check whether ReportUserActivities belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportUserActivities</param>
        /// <returns>True if the job id matches</returns>

        private bool IsUserActivitiesOfJob(ReportUserActivities m)
        {
            // This model uses the jobID spelling, unlike the other inventory and permission models
            // around it.
            return m.jobID == nyeizZ;
        }
        /// <summary>
        /// Create ReportUserActivitiesView from ReportUserActivities.
        /// </summary>
        /// <param name="m">Model of type ReportUserActivities</param>
        /// <returns>ReportUserActivitiesView</returns>

        private static ReportUserActivitiesView ToUserActivitiesView(ReportUserActivities m)
        {
            return new ReportUserActivitiesView(m);
        }
        /// <summary>
        /// Check whether ReportEffectivePermissionsOfUsers belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportEffectivePermissionsOfUsers</param>
        /// <returns>True if the job id matches</returns>

        private bool IsEffectivePermissionsOfUsersOfJob(ReportEffectivePermissionsOfUsers m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportEffectivePermissionsOfUsersView from ReportEffectivePermissionsOfUsers.
        /// </summary>
        /// <param name="m">Model of type ReportEffectivePermissionsOfUsers</param>
        /// <returns>ReportEffectivePermissionsOfUsersView</returns>

        private static ReportEffectivePermissionsOfUsersView ToEffectivePermissionsOfUsersView(ReportEffectivePermissionsOfUsers m)
        {
            return new ReportEffectivePermissionsOfUsersView(m);
        }
        /// <summary>
        /// Check whether ReportSharePointObjectsUserPerm belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointObjectsUserPerm</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSharePointObjectsUserPermOfJob(ReportSharePointObjectsUserPerm m)
        {
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSharePointObjectsUserPermView from ReportSharePointObjectsUserPerm.
        /// </summary>
        /// <param name="m">Model of type ReportSharePointObjectsUserPerm</param>
        /// <returns>ReportSharePointObjectsUserPermView</returns>

        private static ReportSharePointObjectsUserPermView ToSharePointObjectsUserPermView(ReportSharePointObjectsUserPerm m)
        {
            return new ReportSharePointObjectsUserPermView(m);
        }
        /// <summary>
        /// Check whether ReportSearchApplicationManagedProperties belongs to the current job (2007 view).
        /// </summary>
        /// <param name="m">Model of type ReportSearchApplicationManagedProperties</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSearchApplicationManagedProperties2007OfJob(ReportSearchApplicationManagedProperties m)
        {
            // This has the same test as IsSearchApplicationManagedPropertiesOfJob, paired here
            // with the 2007 view converter.
            return m.jobId == nyeizZ;
        }
        /// <summary>
        /// Create ReportSearchApplicationManagedPropertiesView2007 from ReportSearchApplicationManagedProperties.
        /// </summary>
        /// <param name="m">Model of type ReportSearchApplicationManagedProperties</param>
        /// <returns>ReportSearchApplicationManagedPropertiesView2007</returns>

        private static ReportSearchApplicationManagedPropertiesView2007 ToSearchApplicationManagedPropertiesView2007(ReportSearchApplicationManagedProperties m)
        {
            return new ReportSearchApplicationManagedPropertiesView2007(m);
        }
        /// <summary>
        /// Check whether ReportSearchApplicationManagedProperties belongs to the current job.
        /// </summary>
        /// <param name="m">Model of type ReportSearchApplicationManagedProperties</param>
        /// <returns>True if the job id matches</returns>

        private bool IsSearchApplicationManagedPropertiesOfJob(ReportSearchApplicationManagedProperties m)
        {
            // This is the non-2007 twin of the filter above. Its test is identical, so a record
            // that passes one also passes the other.
            return m.jobId == nyeizZ;
        }
    }
}
