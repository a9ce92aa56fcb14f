/*
 * Sends a heartbeat message every three seconds while the agent is collecting. BeginCollect
 * creates the timer and hooks its Elapsed event, and OnCollect starts it. Each tick builds an XML
 * message with the job id, a UTC timestamp and the process working set, and hands it to
 * NotificationSender. BeginCollect must run before OnCollect, which dereferences the timer
 * BeginCollect creates.
 */
using Microsoft.SharePoint;
using System;
using System.Timers;
using System.Xml;
using AgentCore;
using Pelvera.DockitSPMgrService.Logging;
using BririVan.Models;
using Pelvera.Windows.Application.Text;

namespace DataCollection
{
    class HealthDataCollector : DataCollectorBase
    {
        private ReportRequestManager mAgentBase;
        #region "Private variables..."

        /// <summary>
        /// Static, so it is shared by all instances; each BeginCollect call replaces it with a new
        /// timer.
        /// </summary>
        private static Timer mHealthBroadcastTimer;
        protected internal ReportRequestManager Manager
        {
            get { return mAgentBase; }
        }

        #endregion
        internal HealthDataCollector(ReportRequestManager manager)
            : base("AgentHealthDataCollector", manager)
        {
            mAgentBase = manager;
        }

        protected override bool BeginCollect()
        {
            // The interval is 3000 ms. A new System.Timers.Timer stays disabled until OnCollect
            // sets Enabled, and it then repeats at that interval.
            mHealthBroadcastTimer = new Timer(1000 * 3);
            mHealthBroadcastTimer.Elapsed += MHealthBroadcastTimer_Elapsed;
            return true;
        }

        /// <summary>
        /// Raised on a thread-pool thread, not on the thread that started the timer.
        /// </summary>
        private void MHealthBroadcastTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            BroadcastHealthData();
        }

        protected override bool OnCollect()
        {
            mHealthBroadcastTimer.Enabled = true;
            return true;
        }

        protected override bool EndCollect()
        {
            return true;
        }

        /// <summary>
        /// Broadcasts all metadata captured by the agent
        /// </summary>
        private bool BroadcastHealthData()
        {
            bool status = false;

            try
            {
                // An expired evaluation suppresses the message, but the timer keeps firing, so
                // heartbeats resume if the flag is cleared.
                if (Product.IsEvalPeriodExpired)
                {
                    return false;
                }
                AgentStreams message = CreateStreams();

                using (XmlWriter writer = CreateMessageWriter(message))
                {
                    writer.WriteStartElement("Data");

                    XmlWriterExtensions.WriteElement<string>(writer, "Scope", "Heartbeat");
                    writer.WriteStartElement("Body");
                    XmlWriterExtensions.WriteElement<string>(writer, "JobId", mAgentBase.jobId);
                    // HealthIndex is the constant 5 in every heartbeat.
                    XmlWriterExtensions.WriteElement<int>(writer, "HealthIndex", 5);
                    XmlWriterExtensions.WriteElement<DateTime>(writer, "HealthOn", DateTime.UtcNow);
                    // The working set of this process, in bytes.
                    XmlWriterExtensions.WriteElement<long>(writer, "Memory", Environment.WorkingSet);
                    writer.WriteEndElement();

                    writer.Flush();
                    writer.Close();
                }
                // Rewinds the stream the writer filled so the receiver reads the message from its
                // start.
                message.MessageStream.Position = 0;
                NotificationSender.OnNotificationSend(message.MessageStream);
                status = true;
            }
            catch (Exception exception)
            {
                Log.WriteLine("AgentHealthDataCollector", "BroadcastHealthData", new string[] { exception.Message });
            }

            return status;
        }
    }
}
