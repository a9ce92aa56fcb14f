/*
 * Reports the IIS instance id that SharePoint records for the configured site URL's zone and sends
 * it to the notifier as a one-off XML message. OnCollect resolves the web application and the URL
 * zone, then builds a Data element with Scope WebInstanceID, the URL and the id, and sends it. The
 * begin and end hooks do no work.
 */
using System;
using System.Xml;
using Microsoft.SharePoint.Administration;
using Infrastructure;

namespace CommonCollectors
{
    internal partial class CommonFunctionsCollector : Collectors.DataCollectorBase
    {
        protected internal CollectorSettings Manager
        {
            get { return managerSettings; }
        }
        internal CommonFunctionsCollector(CollectorSettings manager)
            : base("CommonFunctions", manager)
        {
            // Stores the settings reference behind the Manager property, in addition to handing it
            // to the base class.
            managerSettings = manager;
        }

        protected override bool OnCollect()
        {
            long webInstanceId = 0;
            try
            {
                // When IsEvalPeriodExpired is true, the method returns false before any lookup;
                // every other path, including a caught failure, returns true.
                if (BririVan.Models.Product.IsEvalPeriodExpired)
                {
                    return false;
                }
                //Get the InstanceID
                SPWebApplication webApplication = SPWebApplication.Lookup(new Uri(Manager.SiteUrl));
                f.UrlZoneHelper zoneHelper = new f.UrlZoneHelper();
                SPUrlZone urLzone = zoneHelper.GetUrlZone(Manager.SiteUrl);

                // If the web application lookup, zone resolution or IIS settings read throws, the
                // outer catch logs it and no message is sent, so the initial 0 is never reported.
                webInstanceId = webApplication.IisSettings[urLzone].PreferredInstanceId;

                ReportMessage message;
                XmlWriter writer;
                try
                {
                    // Failures while building or sending the message are caught here and logged
                    // under their own labels, separately from the lookup failures above.
                    message = GenerateMessageTemplate();
                    writer = GetMessageWriter(message);
                    try
                    {
                        writer.WriteStartElement("Data");
                        XmlElementWriter.WriteElement<string>(writer, "Scope", "WebInstanceID");
                        writer.WriteStartElement("Body");
                        XmlElementWriter.WriteElement<string>(writer, "URL", Manager.SiteUrl);
                        XmlElementWriter.WriteElement<long>(writer, "InstanceID", webInstanceId);
                        writer.WriteEndElement();
                        writer.WriteEndElement();
                        writer.Flush();
                        writer.Close();
                    }
                    finally
                    {
                        if (writer != null)
                            ((IDisposable)writer).Dispose();
                    }
                    // Rewinds the stream the writer just filled, so OnNotificationSend reads the
                    // XML from its first byte.
                    message.MessageStream.Position = 0;
                    Notifier.OnNotificationSend(message.MessageStream);
                }
                catch (Exception ex)
                {
                    DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("AgentHealthDataCollector", "OnCollect", "Generate Message", ex.Message);
                }
            }
            catch (Exception ex)
            {
                DiagnosticsHost.ErrorLogHost.GetLogger().LogMessage("CommonFunctions", "OnCollect", ex.Message);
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
