/*
 * Runs one migration-planning report chosen by name and then sends a completion record to the
 * client. OnCollect maps Manager.ReportName to a report-specific ICollectReport and hands it to a
 * new ReportScopeExecutor built on the same Manager. CreateXMLForClient then writes a Data element
 * marking the job completed, closes the writer and rewinds the message buffer. When a log file
 * stream exists, it reopens that file and passes it to ActivityLogEvents. The completion record is
 * written once per run, whether the report succeeded or failed.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;
using __nb3f9fd98a41616727d318d9b;

namespace BuiltInCollectors
{
    internal sealed class MigrationPlanningCollector : CollectorBase
    {
        public MigrationPlanningCollector(yVY51.CollectionOptions manager)
            : base("MigrationPlanningDataCollectorManager", manager)
        {
        }

        protected override bool OnCollect()
        {
            bool completionSent = false;
            try
            {
                string strReportName = Manager.ReportName;
                // Names are matched exactly, case included. A name outside these four runs no
                // report, but still reaches the completion record below and returns true.
                switch (strReportName)
                {
                    case "List Inventory":
                        // Each case builds its own executor and collector from the same Manager;
                        // only the collector type differs between the four cases.
                        Reporting.ReportScopeExecutor reportScopeExecutor = new Reporting.ReportScopeExecutor(Manager);
                        Reporting.ICollectReport listInventoryDataCollector = new Reporting.ListInventoryDataCollector(Manager);
                        reportScopeExecutor.Execute(listInventoryDataCollector);
                        break;

                    case "List Item Inventory":
                        Reporting.ReportScopeExecutor reportScopeExecutors = new Reporting.ReportScopeExecutor(Manager);
                        Reporting.ICollectReport listItemInventoryDataCollector = new Reporting.ListItemInventoryDataCollector(Manager);
                        reportScopeExecutors.Execute(listItemInventoryDataCollector);
                        break;

                    case "Site Collection Inventory":
                        Reporting.ReportScopeExecutor siteCollExecuter = new Reporting.ReportScopeExecutor(Manager);
                        Reporting.ICollectReport SiteCollInventoryDataCollector = new Reporting.SiteCollectionInventoryDataCollector(Manager);
                        siteCollExecuter.Execute(SiteCollInventoryDataCollector);
                        break;

                    case "Site Inventory":
                        Reporting.ReportScopeExecutor siteExecuter = new Reporting.ReportScopeExecutor(Manager);
                        Reporting.ICollectReport siteInventoryDataCollector = new Reporting.SiteInventoryDataCollector(Manager);
                        siteExecuter.Execute(siteInventoryDataCollector);
                        break;
                }

                // If a report throws, the exception is logged, the completion XML is still sent
                // (once) and OnCollect returns false.
                completionSent = true;
                CreateXMLForClient();
            }
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("MigrationPlanningCollector", "OnCollect()", new string[] { Exp.Message });
                // completionSent is already true when the exception came from CreateXMLForClient
                // itself, for example from reopening the log file in its finally block. Calling it
                // again would write to a writer that has already been closed.
                if (!completionSent)
                {
                    CreateXMLForClient();
                }
                return false;
            }

            // True only when every step above completed without an exception.
            return true;
        }

        private void CreateXMLForClient()
        {
            try
            {
                writer.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(writer, "Scope", "Completed");
                yVY51.XmlHelper.WriteElement<string>(writer, "JobId", ReportManager.JobID);
                yVY51.XmlHelper.WriteElement<string>(writer, "ReportName", ReportManager.ReportName);
                writer.WriteEndElement();
            }
            catch (Exception Exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("ConfigurationDataCollecterManager", "CreateXMLForClient()", new string[] { Exp.Message });
            }
            finally
            {
                // These steps run even when writing the Data element failed, so the writer is
                // closed and the buffer is rewound to position 0 for whoever reads it next.
                writer.Flush();
                writer.Close();
                ActivityBuffer.MessageStream.Position = 0;

                if (ReportManager.oFileStream != null)
                {
                    string strLogFileName = ReportManager.oFileStream.GetFileName();
                    ((IDisposable)ReportManager.oFileStream).Dispose();
                    // The file name is read before the stream is disposed, and the file is
                    // reopened only afterwards, so that stream no longer holds it. FileMode.Open
                    // throws if the file is gone, and that exception leaves this method.
                    System.IO.FileStream ohFileStream = new System.IO.FileStream(strLogFileName, System.IO.FileMode.Open);
                    if (this.ActivityLogEvents != null)
                    {
                        this.ActivityLogEvents.OnActivityLog(ohFileStream);
                    }

                }
            }


        }
    }

}
