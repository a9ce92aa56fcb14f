/*
 * Runs one policy or settings report, picked by the manager's report name, and then sends the
 * client a completion message. OnCollect maps each of eight report names to a Reporting data
 * collector and runs it through a ReportScopeExecutor built on the same manager. Any exception is
 * logged and turned into a false result. CreateXMLForClient writes the Completed message, then
 * closes and rewinds Streams.MessageStream. When a log exists, it also passes the saved activity
 * log file to BroadcastCallback.
 */
using System;

using AgentCore;
using Reporting;

namespace DataCollection
{
    /// <summary>
    /// This class collects SharePoint properties and send it to the client
    /// </summary>
    sealed internal class PolicyCollectorManager : DataCollectorBase
    {
        /// <summary>
        /// Typed alias for the base Manager; both names reach one object, read here for JobID,
        /// ReportName and LogCSVFile.
        /// </summary>
        private ReportRequestManager SPDSCManager { get { return Manager; } }
        /// <summary>
        /// Constructor of the class
        /// </summary>
        /// <param name="manager">Data collector manager object is passed as parameter here</param>
        public PolicyCollectorManager(ReportRequestManager manager)
            : base("PolicyDataCollectorManager", manager)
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
                // Names must match exactly, including spaces and the hyphen. For instance,
                // Regional Settings runs RegionalSettingsDataCollector, while an unmatched name
                // runs nothing and still returns true.
                switch (reportName)
                {
                    case "Blocked File Types":
                        // In every case Manager is cast to Reporting.IReportManager for both
                        // objects; a failed cast throws and is caught below as a failed
                        // collection.
                        Reporting.ReportScopeExecutor onto = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport newt = new Reporting.BlockedFileTypesDataCollector((Reporting.IReportManager)Manager);
                        onto.Execute(newt);
                        break;
                    case "Regional Settings":
                        Reporting.ReportScopeExecutor networks = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport minors = new Reporting.RegionalSettingsDataCollector((Reporting.IReportManager)Manager);
                        networks.Execute(minors);
                        break;
                    case "Resource Throttling Settings":
                        Reporting.ReportScopeExecutor experiences = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport predicteds = new Reporting.ResourceThrottlingSettingsDataCollector((Reporting.IReportManager)Manager);
                        experiences.Execute(predicteds);
                        break;
                    case "Self Service Site Management":
                        Reporting.ReportScopeExecutor planning = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport insight = new Reporting.SelfServiceSiteManagementDataCollector((Reporting.IReportManager)Manager);
                        planning.Execute(insight);
                        break;
                    case "SharePoint Designer Settings - Site Collection Level":
                        Reporting.ReportScopeExecutor race = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport course = new Reporting.SharePointDesignerSettingsSiteCollectionLevelDataCollector((Reporting.IReportManager)Manager);
                        race.Execute(course);
                        break;
                    case "SharePoint Designer Settings - Web Application Level":
                        Reporting.ReportScopeExecutor archive = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport schools = new Reporting.SharePointDesignerSettingsWebApplicationLevelDataCollector((Reporting.IReportManager)Manager);
                        archive.Execute(schools);
                        break;
                    case "Site Collection Quotas and Locks":
                        Reporting.ReportScopeExecutor landscape = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport quotas = new Reporting.SiteCollectionQuotasAndLocksDataCollector((Reporting.IReportManager)Manager);
                        landscape.Execute(quotas);
                        break;
                    case "Web Application Use Confirmation and Deletion":
                        Reporting.ReportScopeExecutor studies = new Reporting.ReportScopeExecutor((Reporting.IReportManager)Manager);
                        Reporting.ICollectReport parenting = new Reporting.WebApplicationUseConfirmationAndDeletionDataCollector((Reporting.IReportManager)Manager);
                        studies.Execute(parenting);
                        break;

                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, not the stack trace, and the false result
                // is returned after the completion message is sent.
                ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("PolicyCollectorManager", "OnCollect()", new string[] { ex.Message });
                succeeded = false;
            }
            // The completion message is sent after the selected report finishes, also when
            // no case matched or the report failed.
            CreateXMLForClient();
            // A failure in report execution is reported through the result.
            return succeeded;
        }

        /// <summary>
        /// Writes a Data element with Scope set to Completed, JobId and ReportName to
        /// MessageWriter, then ends the stream and passes on any activity log.
        /// </summary>
        private void CreateXMLForClient()
        {
            // Any error while writing these elements is dropped without being logged; the finally
            // block still runs.
            try
            {
                MessageWriter.WriteStartElement("Data");
                MessageWriter.WriteElement<string>("Scope", "Completed");
                MessageWriter.WriteElement<string>("JobId", SPDSCManager.JobID);
                MessageWriter.WriteElement<string>("ReportName", SPDSCManager.ReportName);
                MessageWriter.WriteEndElement();
            }
            catch (Exception)
            {
            }
            finally
            {
                // Flush and Close run in every case, and the stream is rewound so that it is read
                // from its start.
                MessageWriter.Flush();
                MessageWriter.Close();

                Streams.MessageStream.Position = 0;

                // With an activity log present, it is saved to CSV, disposed, and its file is
                // reopened by path; the open FileStream goes to BroadcastCallback only when that
                // is set. Exceptions raised here are not caught in this method or in OnCollect.
                if (SPDSCManager.LogCSVFile != null)
                {
                    string path = SPDSCManager.LogCSVFile.SaveActLogAsCsv();
                    SPDSCManager.LogCSVFile.Dispose();
                    System.IO.FileStream file = new System.IO.FileStream(path, System.IO.FileMode.Open);

                    if (BroadcastCallback != null)
                        BroadcastCallback.OnActivityLog(file);
                }
            }
        }
    }
}
