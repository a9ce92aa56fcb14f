/*
 * Reports which IIS site instance serves a SharePoint web application. Collection stops early when
 * the evaluation period has expired. Otherwise it resolves the URL zone of the manager's web
 * application URL through StorageInspector and reads that zone's preferred IIS instance ID. It
 * then writes a Scope element and a Body holding the URL and the ID into an XML message, and
 * passes the rewound message stream to NotificationSender. Failures in either stage are logged
 * rather than thrown, and collection still reports success.
 */
using System;
using System.Xml;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using System.Windows.Forms;
using AgentCore;
using DataCollection;
using Progress;

namespace AgentHealth
{
    internal class CommonFunctionsCollector : DataCollectorBase
    {
        private ReportRequestManager oManager;
        protected internal ReportRequestManager Manager
        {
            get { return oManager; }
        }

        internal CommonFunctionsCollector(ReportRequestManager oAgent) : base("CommonFunctions", oAgent)
        {
            oManager = oAgent;         
        }

        /// <summary>
        /// Returns false only when the evaluation has expired; every other path returns true,
        /// including paths where a failure was logged.
        /// </summary>
        protected override bool OnCollect()
        {
            long lInstanceID = 0;
           
            try
            {
                // Check for eval validity
                if (BririVan.Models.Product.IsEvalPeriodExpired)
                {
                    return false;
                }

                // getting instanceID
                SPWebApplication webApp = SPWebApplication.Lookup(new System.Uri(oManager.WebAppUrl));
                StorageInspector spUrlZone = new StorageInspector();
                SPUrlZone urlZone = spUrlZone.GetUrlZone(oManager.WebAppUrl);
                // The zone decides which IIS settings entry is read. When the URL matches no
                // alternate URL, GetUrlZone falls back to the enum's zero value, and that value is
                // used here.
                lInstanceID = webApp.IisSettings[urlZone].PreferredInstanceId;

                // Generate message
                try
                {
                    AgentStreams oMessageSource = CreateStreams();
                    using (XmlWriter writer = CreateMessageWriter(oMessageSource))
                    {
                        // Scope
                        writer.WriteStartElement("Data");
                        XmlWriterExtensions.WriteElement(writer, "Scope", "WebInstanceID");

                        // Body
                        writer.WriteStartElement("Body");

                        // Web URL
                        XmlWriterExtensions.WriteElement(writer, "URL", oManager.WebAppUrl);

                        // Instance ID
                        XmlWriterExtensions.WriteElement(writer, "InstanceID", lInstanceID);
                        writer.WriteEndElement();

                        writer.WriteEndElement();
                        writer.Flush();
                        writer.Close();
                    }
                    // Rewinds the stream after the writer is closed, so the notification reads the
                    // message from its start rather than from the end where writing stopped.
                    oMessageSource.MessageStream.Position = 0;
                    NotificationSender.OnNotificationSend(oMessageSource.MessageStream);
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogger().LogError("AgentHealthDataCollector", "OnCollect", "Generate Message", ex.Message);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("CommonFunctions", "OnCollect", ex.Message);
            }

            return true;
        }

        protected override bool EndCollect()
        {
            return true;
        }

        protected override bool BeginCollect()
        {
            return true;
        }
    }
}
