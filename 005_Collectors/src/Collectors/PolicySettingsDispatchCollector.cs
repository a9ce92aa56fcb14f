/*
 * Picks one of eight policy-settings report collectors from the manager's report name and runs it.
 * It then sends a completion record and the job's activity log to the client. Each case runs its
 * collector through a new ReportScopeExecutor over the same manager. Because CreateXMLForClient is
 * called from a finally block, it runs on both the success and failure paths. That method adds a
 * Data element with Scope Completed to the shared XmlWriter2, closes the writer and rewinds
 * MessageLog.MessageStream. If the job has a command executer, it disposes it and passes its log
 * file to the request manager.
 */
using Reporting;
using ReportCollection;
using System;

namespace Collectors
{
    internal sealed class PolicySettingsDispatchCollector : CollectorBase
    {
        public PolicySettingsDispatchCollector(ReportRequestManager manager)
          : base("PolicyDataCollectorManager", manager)
        {
        }

        protected override bool OnCollect()
        {
            try
            {
                string reportName = this.Manager.ReportName;

                // Exact, case-sensitive match against eight names; the two SharePoint Designer
                // entries differ only in their Site Collection Level or Web Application Level
                // suffix.
                switch (reportName)
                {
                    case "Blocked File Types":
                        {
                            // Every case follows this pattern: a new executor, a collector built
                            // on this manager, and one Execute call.
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new BlockedFileTypesDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Regional Settings":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new RegionalSettingsDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Resource Throttling Settings":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new ResourceThrottlingSettingsDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Self Service Site Management":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SelfServiceSiteManagementDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "SharePoint Designer Settings - Site Collection Level":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SharePointDesignerSettingsSiteCollectionLevelDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "SharePoint Designer Settings - Web Application Level":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SharePointDesignerSettingsWebApplicationLevelDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Site Collection Quotas and Locks":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SiteCollectionQuotasAndLocksDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Web Application Use Confirmation and Deletion":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new WebApplicationUseConfirmationAndDeletionDataCollector(this.Manager);
                            executor.Execute(report1);
                        } break;
                }
            }
            catch (Exception ex)
            {
                // Any exception from the chosen collector ends here; the finally block still sends
                // the completion message before false is returned.
                return false;
            }
            finally
            {
                // Runs after the switch, whether or not a report ran, including when a report
                // throws.
                CreateXMLForClient();
            }
            // Returns true when no report threw; otherwise false.
            return true;
        }

        /// <summary>
        /// Closes XmlWriter2, so it must be the last use of that writer in the job. An exception
        /// this method raises from its own finally block escapes OnCollect, since OnCollect calls
        /// it from a finally block outside its try.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                XmlWriter2.WriteStartElement("Data");
                XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "Completed");
                XmlWriterHelper.WriteElement(XmlWriter2, "JobId", CurrentJob.JobID);
                XmlWriterHelper.WriteElement(XmlWriter2, "ReportName", CurrentJob.ReportName);
                XmlWriter2.WriteEndElement();
            }
            catch (Exception ex)
            {
            }
            finally
            {
                // Flush, close and rewind run even if writing the Data element failed, because
                // that failure is caught and ignored above.
                XmlWriter2.Flush();
                XmlWriter2.Close();
                MessageLog.MessageStream.Position = 0;

                // The log path is read before the executer is disposed, because the executer is
                // not used after Dispose.
                if (CurrentJob.spCommandExecuter != null)
                {
                    string logFile = CurrentJob.spCommandExecuter.GetLogFile();
                    (CurrentJob.spCommandExecuter as IDisposable).Dispose();
                    // FileMode.Open throws if the log file does not exist, and that exception
                    // leaves this method.
                    System.IO.FileStream LogStream = new System.IO.FileStream(logFile, System.IO.FileMode.Open);
                    if (this.RequestManager != null)
                    {
                        // Only reached when a request manager exists; without one the opened log
                        // stream is not handed on.
                        this.RequestManager.OnActivityLog(LogStream);
                    }
                }
            }
        }
    }
}
