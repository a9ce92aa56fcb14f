/*
 * Runs one inventory report, chosen by the manager's report name, and then tells the client the
 * job is done. OnCollect picks a Reporting data collector for that name and has a
 * ReportScopeExecutor built on the same manager run it. Any exception is logged and turned into a
 * false result. CreateXMLForClient then writes the Completed message to MessageWriter, closes it
 * and rewinds Streams.MessageStream. When an activity log exists, it also hands the saved log file
 * to BroadcastCallback.
 */
using System;
using System.IO;

using AgentCore;
using Reporting;

namespace DataCollection
{
    /// <summary>
    /// This class collects SharePoint properties and send it to the client
    /// </summary>
    sealed internal class InventoryCollectorManager : DataCollectorBase
    {
        /// <summary>
        /// Typed alias for the base Manager, so both names reach the same object; used here to read
        /// JobID, ReportName and LogCSVFile.
        /// </summary>
        private ReportRequestManager SPDSCManager { get { return Manager; } }
        /// <summary>
        /// Constructor of the class
        /// </summary>
        /// <param name="manager">Data collector manager object is passed as parameter here</param>
        public InventoryCollectorManager(ReportRequestManager manager)
            : base("MigrationPlanningDataCollectorManager", manager)
        {

        }

        /// <summary>
        /// It collects all the SharePoint Properties and sends to clients
        /// </summary>
        protected override bool OnCollect()
        {
            bool succeeded = true;
            try
            {
                string reportName = Manager.ReportName;
                // Matching is exact and case-sensitive. A name outside the four cases runs no
                // collector, yet OnCollect still returns true and the Completed message is still
                // sent.
                switch (reportName)
                {
                    case "List Inventory":
                        // Each case casts Manager to Reporting.IReportManager for both the
                        // executor and the collector, so both work on one manager instance; if the
                        // cast fails, the InvalidCastException is caught below and the result is
                        // false.
                        Reporting.ReportScopeExecutor listExecutor = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport listCollector = new Reporting.ListInventoryDataCollector((Reporting.IReportManager)Manager);
                        listExecutor.Execute(listCollector);
                        break;
                    case "List Item Inventory":
                        Reporting.ReportScopeExecutor network = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport minor = new Reporting.ListItemInventoryDataCollector((Reporting.IReportManager)Manager);
                        network.Execute(minor);
                        break;
                    case "Site Collection Inventory":
                        Reporting.ReportScopeExecutor experience = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport predicted = new Reporting.SiteCollectionInventoryDataCollector((Reporting.IReportManager)Manager);
                        experience.Execute(predicted);
                        break;
                    case "Site Inventory":
                        Reporting.ReportScopeExecutor planning = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport insight = new Reporting.SiteInventoryDataCollector((Reporting.IReportManager)Manager);
                        planning.Execute(insight);
                        break;
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("InventoryCollectorManager", "OnCollect()", new string[] { ex.Message });
                succeeded = false;
            }
            // The completion message is written after the chosen report has been executed, so
            // clients see Completed only once collection returns, also when it failed.
            CreateXMLForClient();
            // Exceptions from report execution are logged and reported as failure.
            return succeeded;
        }

        /// <summary>
        /// Writes a Data element holding Scope set to Completed, JobId and ReportName, then
        /// finishes the message stream and passes on any activity log.
        /// </summary>
        private void CreateXMLForClient()
        {
            try
            {
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement<string>("Scope", "Completed");
                MessageWriter.WriteElement<string>("JobId", SPDSCManager.JobID);
                MessageWriter.WriteElement<string>("ReportName", SPDSCManager.ReportName);
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("ConfigurationDataCollecterManager", "CreateXMLForClient()", new string[] { ex.Message });
            }
            finally
            {
                // These steps sit in finally, so the writer is flushed and closed and the stream
                // rewound to position 0 whether or not the Completed elements were written.
                MessageWriter.Flush();
                MessageWriter.Close();

                Streams.MessageStream.Position = 0;

                // Only when an activity log exists: it is saved as CSV and disposed, then its file
                // is opened again by path, and the open stream goes to BroadcastCallback only if
                // that is set. An exception here is not caught in this method and reaches the
                // caller of OnCollect.
                if (SPDSCManager.LogCSVFile != null)
                {
                    string path = SPDSCManager.LogCSVFile.SaveActLogAsCsv();
                    SPDSCManager.LogCSVFile.Dispose();
                    FileStream file = new FileStream(path, FileMode.Open);

                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(file);
                }
            }
        }
    }
}
