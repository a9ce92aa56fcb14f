/*
 * Picks one inventory report collector from the manager's report name and runs it. It then sends a
 * completion record and the job's activity log to the client. OnCollect chooses one of four
 * collectors and runs it through a ReportScopeExecutor built on the same manager. It then calls
 * CreateXMLForClient once: from the try block if nothing threw, or from the catch block if the
 * switch threw first. CreateXMLForClient writes a Data element with Scope set to Completed on the
 * shared XmlWriter2, closes that writer and rewinds MessageLog.MessageStream. If the job has a
 * command executer, it disposes it and hands its log file to the request manager.
 */
using Reporting;
using ReportCollection;
using System;

namespace Collectors
{
    internal sealed class InventoryDispatchCollector : CollectorBase
    {
        /// <summary>
        /// Holds no state of its own; everything OnCollect uses is reached through members of
        /// CollectorBase.
        /// </summary>
        public InventoryDispatchCollector(ReportRequestManager manager) : base("MigrationPlanningDataCollectorManager", manager)
        {
        }

        protected override bool OnCollect()
        {
            // Keeps the completion XML from being sent twice. It is set just before the normal
            // call, so if CreateXMLForClient throws there, the catch block sees true and does not
            // call it again.
            bool completionSent = false;
            try
            {
                string reportName = this.Manager.ReportName;

                // Matching is exact and case-sensitive, so "site inventory" in lower case matches
                // no case.
                switch (reportName)
                {
                    case "List Inventory":
                         {
                            // Each case builds a fresh executor over the same manager and passes
                            // it the chosen ICollectReport; the cases differ only in the collector
                            // class.
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new ListInventoryDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "List Item Inventory":
                         {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new ListItemInventoryDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Site Collection Inventory":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SiteCollectionInventoryDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                    case "Site Inventory":
                        {
                            ReportScopeExecutor executor = new ReportScopeExecutor(this.Manager);
                            ICollectReport report1 = new SiteInventoryDataCollector(this.Manager);
                            executor.Execute(report1);
                        }
                        break;
                }
                // Runs after the switch, whether or not a report ran. If a report throws, it runs
                // from the catch block instead.
                completionSent = true;
                CreateXMLForClient();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLog("InventoryDispatchCollector", "OnCollect()", new string[] { ex.Message });
                if (!completionSent)
                {
                    completionSent = true;
                    // The retry is wrapped so that a second failure is swallowed and the method
                    // still returns false.
                    try
                    {
                        CreateXMLForClient();
                    }
                    catch (Exception)
                    {
                    }
                }
                return false;
            }
            // Returns true when collection completed; exceptions are logged and return false.
            return true;
        }

        /// <summary>
        /// Closes XmlWriter2, so it must be the last thing in the job that writes to that writer.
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
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLog("ConfigurationDataCollecterManager", "CreateXMLForClient()", new string[] { ex.Message });
            }
            finally
            {
                // Flush, close and rewind run even when writing the Data element failed, so the
                // message stream is left readable from position 0.
                XmlWriter2.Flush();
                XmlWriter2.Close();
                MessageLog.MessageStream.Position = 0;

                // The log path is read before the executer is disposed, because the executer is
                // not used after Dispose. If that file is missing, FileMode.Open throws out of
                // this finally block. On the normal path that lands in OnCollect's catch with
                // completionSent already true, so there is no retry and the result is false.
                if (CurrentJob.spCommandExecuter != null)
                {
                    string logFile = CurrentJob.spCommandExecuter.GetLogFile();
                    (CurrentJob.spCommandExecuter as IDisposable).Dispose();
                    System.IO.FileStream LogStream = new System.IO.FileStream(logFile, System.IO.FileMode.Open);
                    if (this.RequestManager != null)
                    {
                        // Only reached when a request manager exists; without one the opened log
                        // stream is not passed anywhere.
                        this.RequestManager.OnActivityLog(LogStream);
                    }
                }
            }
        }
    }
}
