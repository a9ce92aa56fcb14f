/*
 * Runs one configuration report chosen by name and then tells the client the run finished.
 * OnCollect matches Manager.ReportName against a fixed set of report titles and wraps the matching
 * collector in a ReportScopeExecutor built over the same settings, then executes it. Afterwards
 * CreateXMLForClient writes a small Data element with the job id and report name into the shared
 * message writer. It then closes the writer, rewinds the message stream and hands any activity log
 * file to the notifier as a stream. Failures are logged rather than thrown, and OnCollect reports
 * true in every case.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using System.Security.Principal;

using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using Infrastructure;
using Reporting;

using SharePointObjects = Microsoft.SharePoint;

namespace Collectors
{
    /// <summary>
    /// BL level data collector implementation.
    /// </summary>
    internal sealed class ConfigurationCollector : DataCollectorBase
    {
        #region **---CONSTRUCTOR---**

        /// <summary>
        /// Passes a fixed collector name and the settings to the base class; the class declares no
        /// state of its own and reads everything through inherited members such as Manager,
        /// ReportingData, XmlMessageWriter, Message and Notifier.
        /// </summary>
        public ConfigurationCollector(CollectorSettings manager)
            : base("ConfigurationDataCollectorManager", manager)
        {
        }

        #endregion

        #region postImplementation

        /// <summary>
        /// The return value never reflects success: a matched report, an unknown name and a caught
        /// exception all end in true, so callers cannot tell them apart from the result.
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                string reportName = Manager.ReportName;
                // A string switch matches exactly and case-sensitively, so a report name that
                // differs from a case label only in case or spacing falls through to default.
                switch (reportName)
                {
                    case "Alternate Access Mappings":
                        {
                            // Each case builds a fresh executor over Manager and passes it that
                            // report's collector through ICollectReport; only the collector type
                            // differs between the cases.
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new AlternateAccessMappingsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Alternate Access Mappings - External Resource":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new AlternateAccessMappingsExternalResourceDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Data Retrieval Settings":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new Reporting.DataRetrievalSettings(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "List General Settings":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new ListGeneralSettingsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "List Templates":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new ListTemplatesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Managed Paths":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new ManagedPathsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Site Collection Workflow Templates":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SiteCollectionWorkflowTemplatesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Site Content Types":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SiteContentTypesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Site Settings":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SiteSettingsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Web Application E-Mail Settings":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new WebApplicationEmailSettingsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Web Application General Settings":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new WebApplicationGeneralSettingsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "Web Parts":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new WebPartsDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }
                    case "SEO Properties":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SEOPropertiesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }

                    case "Search Application Managed Properties":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SearchApplicationManagedPropertiesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }

                    case "Search Application Crawled Properties":
                        {
                            Reporting.ReportScopeExecutor executor = new Reporting.ReportScopeExecutor(Manager);
                            Reporting.ICollectReport report = new SearchApplicationCrawledPropertiesDataCollector(Manager);
                            executor.Execute(report);
                            break;
                        }

                    // An unrecognized report name collects nothing but still reaches
                    // CreateXMLForClient, so the client still receives the Completed element.
                    default:
                        break;
                }
                // Runs only when the chosen collector returns without throwing; an exception from
                // Execute jumps to the catch below, so on that path no Completed element is
                // written and the message writer is not closed.
                this.CreateXMLForClient();
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, not its type or stack trace.
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("SecurityDataCollectorManager", "OnCollect()", ex.Message);
            }
            return true;
        }

        /// <summary>
        /// Writes the completion marker into the inherited XmlMessageWriter, which must still be
        /// open when this is called, and finalizes the outgoing message in its finally block.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                XmlMessageWriter.WriteStartElement("Data");
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "Scope", "Completed");
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "JobId", ReportingData.JobID);
                XmlElementWriter.WriteElement<string>(XmlMessageWriter, "ReportName", ReportingData.ReportName);
                XmlMessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("ConfigurationDataCollecterManager", "CreateXMLForClient()", ex.Message);
            }
            finally
            {
                // These steps run even if writing the element failed: the writer is flushed and
                // closed so the message stream holds the complete XML, and the position is reset
                // to 0 so a reader of Message.MessageStream starts at the beginning rather than at
                // the end.
                XmlMessageWriter.Flush();
                XmlMessageWriter.Close();

                Message.MessageStream.Position = 0;

                if (ReportingData.ActivityLogFile != null)
                {
                    // The path is read before the log object is disposed, because the object is
                    // not used again afterwards; the file is then reopened by that path.
                    string filePath = ReportingData.ActivityLogFile.GetFilePath();
                    ((IDisposable)ReportingData.ActivityLogFile).Dispose();
                    // FileMode.Open throws if the file is missing; because this runs in a finally
                    // block, that exception leaves CreateXMLForClient and is logged by the catch
                    // in OnCollect. The stream is opened even when Notifier is null.
                    FileStream fstream = new FileStream(filePath, FileMode.Open);
                    if (Notifier != null)
                    {
                        // The open stream is handed to the notifier; this method keeps no
                        // reference to it.
                        Notifier.OnActivityLog(fstream);
                    }
                }
            }
        }
        #endregion
    }
}
