/*
 * Runs one configuration report chosen by the manager's ReportCategory, then reports completion to
 * the client. The category string is compared for exact equality against a fixed set of names. The
 * matching branch builds a ReportScopeExecutor and the matching ICollectReport collector from the
 * same manager, cast to IReportManager, and passes the collector to Execute. A category that
 * matches no branch runs nothing but is still reported as completed and successful. Whatever
 * happens, CreateXMLForClient then writes one Completed Data element, closes the message writer,
 * rewinds the stream and hands any result file to the broadcast callback.
 */
#region ASSEMBLIES

using System;
using System.Collections.Generic;
using Pelvera.DockitSPMgrService;
using Reporting;
using AgentCore;

#endregion

namespace DataCollection
{
    /// <summary>
    /// Dispatcher for configuration reports; the only thing it writes to the message writer itself
    /// is the completion element.
    /// </summary>
    internal sealed class ConfigurationDataCollectorManager : DataCollectorBase
    {
        /// <summary>
        /// Typed alias for the base class's Manager, used when building the completion message.
        /// </summary>
        private ReportRequestManager ReportManager { get { return Manager; } }

        #region --[ CONSTRUCTOR ]--

        /// <summary>
        /// Registers under the name "ConfigurationDataCollectorManager" and keeps no state of its
        /// own beyond the base.
        /// </summary>
        public ConfigurationDataCollectorManager(ReportRequestManager manager)
            : base("ConfigurationDataCollectorManager", manager)
        {

        }

        #endregion

        /// <summary>
        /// Returns false only when building or running the selected collector throws; that
        /// exception is logged and swallowed, and the completion message is written either way.
        /// </summary>
        protected override bool OnCollect()
        {
            // Starts true, so a category that matches no branch, and therefore runs nothing, still
            // counts as success.
            bool succeeded = true;
            try
            {
                // Read once. Each comparison below is case-sensitive and must match the whole
                // string, so a name with different casing or spacing falls through every branch.
                // Because all the names are distinct, at most one branch runs, and the order of
                // the branches does not change which one that is.
                String category = this.Manager.ReportCategory;
                // Collect Alternate Access Mappings
                if (category == "Alternate Access Mappings")
                {
                    // Every branch follows this pattern: a fresh executor and a fresh collector
                    // over the same manager, then Execute with the collector. A new category needs
                    // another branch of this shape with its exact name.
                    ReportScopeExecutor AlterAccessMapColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData = new AlternateAccessMappingsDataCollector((IReportManager)this.Manager);
                    AlterAccessMapColl.Execute(collectData);
                }
                else if (category == "Alternate Access Mappings - External Resource")
                {
                    // Collect Alternate Access Mappings External Resoruce
                    ReportScopeExecutor AlterAccessMapExtColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    // A category distinct from plain "Alternate Access Mappings" above; the two
                    // are told apart only by the full text, and each has its own collector type.
                    ICollectReport collectData1 = new AlternateAccessMappingsExternalResourceDataCollector((IReportManager)this.Manager);
                    AlterAccessMapExtColl.Execute(collectData1);
                }
                else if (category == "Data Retrieval Settings")
                {
                    // Collect Data Retrieval Settings
                    ReportScopeExecutor dataRetrieveSettingColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    // Data Retrieval Settings uses the DataRetrievalSettings type as its
                    // collector, built the same way as the others.
                    ICollectReport collectData2 = new DataRetrievalSettings((IReportManager)this.Manager);
                    dataRetrieveSettingColl.Execute(collectData2);
                }
                else if (category == "List General Settings")
                {
                    // Collect List General Settings
                    ReportScopeExecutor listGenSettingColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData3 = new ListGeneralSettingsDataCollector((IReportManager)this.Manager);
                    listGenSettingColl.Execute(collectData3);
                }
                else if (category == "List Templates")
                {
                    // Collect List Templates
                    ReportScopeExecutor ListTemplatesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData4 = new ListTemplatesDataCollector((IReportManager)this.Manager);
                    ListTemplatesColl.Execute(collectData4);
                }
                else if (category == "Managed Paths")
                {
                    // Collect Managed Paths
                    ReportScopeExecutor manageColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData5 = new ManagedPathsDataCollector((IReportManager)this.Manager);
                    manageColl.Execute(collectData5);
                }
                else if (category == "Site Collection Workflow Templates")
                {
                    // Collect Site Collection Workflow Templates
                    ReportScopeExecutor siteWorkflowColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData6 = new SiteCollectionWorkflowTemplatesDataCollector((IReportManager)this.Manager);
                    siteWorkflowColl.Execute(collectData6);
                }
                else if (category == "Site Content Types")
                {
                    // Site Content Types
                    ReportScopeExecutor siteContentTypesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData7 = new SiteContentTypesDataCollector((IReportManager)this.Manager);
                    siteContentTypesColl.Execute(collectData7);
                }
                else if (category == "Site Columns")
                {
                    // Site Columns
                    ReportScopeExecutor siteColumnsColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    // Site Columns and Site Templates follow the same pattern, each with its own
                    // collector over the shared manager.
                    ICollectReport collectData16 = new SiteColumnsDataCollector((IReportManager)this.Manager);
                    siteColumnsColl.Execute(collectData16);
                }
                else if (category == "Site Templates")
                {
                    // Site Templates
                    ReportScopeExecutor siteTemplatesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData17 = new SiteTemplatesDataCollector((IReportManager)this.Manager);
                    siteTemplatesColl.Execute(collectData17);
                }
                else if (category == "Site Settings")
                {
                    // Site Settings
                    ReportScopeExecutor siteSettingsColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData8 = new SiteSettingsDataCollector((IReportManager)this.Manager);
                    siteSettingsColl.Execute(collectData8);
                }
                else if (category == "Site Workflows")
                {
                    // Site Workflows
                    ReportScopeExecutor siteWorkflowsColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData15 = new SiteWorkflowsDataCollector((IReportManager)this.Manager);
                    siteWorkflowsColl.Execute(collectData15);
                }
                else if (category == "Web Application E-Mail Settings")
                {
                    // Web Application E-Mail Settings
                    ReportScopeExecutor webAppEmailSettingColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData9 = new WebApplicationEmailSettingsDataCollector((IReportManager)this.Manager);
                    webAppEmailSettingColl.Execute(collectData9);
                }
                else if (category == "Web Application General Settings")
                {
                    // Web Application General Settings
                    ReportScopeExecutor webAppGenSettingColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData10 = new WebApplicationGeneralSettingsDataCollector((IReportManager)this.Manager);
                    webAppGenSettingColl.Execute(collectData10);
                }
                else if (category == "Web Parts")
                {
                    // Collect Web Parts
                    ReportScopeExecutor webPartsColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData11 = new WebPartsDataCollector((IReportManager)this.Manager);
                    webPartsColl.Execute(collectData11);
                }
                else if (category == "SEO Properties")
                {
                    // SEO Properties
                    ReportScopeExecutor seoPropertiesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData12 = new SEOPropertiesDataCollector((IReportManager)this.Manager);
                    seoPropertiesColl.Execute(collectData12);
                }
                else if (category == "Search Application Managed Properties")
                {
                    // Search Application Managed Properties
                    ReportScopeExecutor managedPropertiesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    // The two search-application categories use separate collectors: this branch
                    // handles managed properties, and the next one handles crawled properties.
                    ICollectReport collectData13 = new SearchApplicationManagedPropertiesDataCollector((IReportManager)this.Manager);
                    managedPropertiesColl.Execute(collectData13);
                }
                else if (category == "Search Application Crawled Properties")
                {
                    // Search Application Crawled Properties
                    ReportScopeExecutor crawledPropertiesColl = new ReportScopeExecutor((IReportManager)this.Manager);
                    ICollectReport collectData14 = new SearchApplicationCrawledPropertiesDataCollector((IReportManager)this.Manager);
                    crawledPropertiesColl.Execute(collectData14);
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is traced; the run is then marked failed and control
                // continues to the completion message.
                ErrorLogHost.ErrorLogger.GetInstance().Trace("SecurityDataCollectorManager", "OnCollect()", new string[] { ex.Message });
                succeeded = false;
            }
            // The completion message is sent also when the report failed.
            this.CreateXMLForClient();
            return succeeded;
        }
        /// <summary>
        /// Writes the Completed element with the manager's JobID and ReportName, then finishes the
        /// message stream. A failure while writing the element is only logged; the finally block
        /// still flushes and closes the writer and rewinds the stream so the caller can read what
        /// was written.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                this.MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(this.MessageWriter, "Scope", "Completed");
                XmlWriterExtensions.WriteElement(this.MessageWriter, "JobId", this.ReportManager.JobID);
                XmlWriterExtensions.WriteElement(this.MessageWriter, "ReportName", this.ReportManager.ReportName);
                this.MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().Trace("ConfigurationDataCollecterManager", "CreateXMLForClient()", new string[] { ex.Message });
            }
            finally
            {
                this.MessageWriter.Flush();
                this.MessageWriter.Close();
                this.Streams.MessageStream.Position = 0;

                // When a result file exists, its path is read before the object is disposed, and
                // the file is then reopened by path; the new FileStream goes to OnActivityLog only
                // if a callback is set.
                if (this.ReportManager.ResultFile != null)
                {
                    string file = this.ReportManager.ResultFile.GetFilePath();
                    this.ReportManager.ResultFile.Dispose();
                    System.IO.FileStream fs = new System.IO.FileStream(file, System.IO.FileMode.Open);
                    if (this.BroadcastCallback != null)
                    {
                        this.BroadcastCallback.OnActivityLog(fs);
                    }
                }
            }
        }
    }
}
