/*
 * Reports where the IIS sites on each SharePoint farm server write their log files, as UNC paths,
 * into the collector's XML output. OnCollect walks the servers of SPFarm.Local, opens each
 * server's IIS configuration remotely with ServerManager, and writes one IISInfo element per site
 * inside a Data element scoped IISSettingsAutoConfig. A server whose connection or site reading
 * throws is skipped and the loop moves on. The finally block then closes the writer, rewinds the
 * message stream and, when a client message exists, writes it to a file and passes that file to
 * the activity logger.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.SharePoint.Administration;
using Microsoft.Web.Administration;
using ReportCollection;

namespace Collectors
{
    internal sealed class IisSettingsCollector : CollectorBase
    {
        public IisSettingsCollector(ReportRequestManager manager)
            : base("IISSettingsCollector", manager)
        {
            // Keeps its own reference to the manager so OnCollect can read the template name,
            // agent name and client message from it.
            mIS = manager;
        }

        /// <summary>
        /// Always returns true, because failures are only logged.
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                try
                {
                    SPFarm farm = SPFarm.Local;
                    SPServerCollection collServers = farm.Servers;

                    // The Data element is opened only when the farm reports at least one server.
                    if (collServers != null && collServers.Count > 0)
                    {
                        XmlWriter2.WriteStartElement("Data");
                        XmlWriterHelper.WriteElement(this.XmlWriter2, "Scope", "IISSettingsAutoConfig");

                        foreach (SPServer server in collServers)
                        {
                            try
                            {
                                // Connect to remote server
                                using (ServerManager serverMgr = ServerManager.OpenRemote(server.Name))
                                {
                                    // Get all sites on remote server
                                    foreach (Site s in serverMgr.Sites)
                                    {
                                        string sExpandEnvVariablePath;
                                        string sIISLogLocation;
                                        // Expansion uses the environment of the collecting
                                        // machine, not the remote server. Any %SystemDrive% left
                                        // unexpanded is then replaced with C:.
                                        sExpandEnvVariablePath = Environment.ExpandEnvironmentVariables(s.LogFile.Directory);
                                        if (sExpandEnvVariablePath.Contains("%SystemDrive%"))
                                        {
                                            sExpandEnvVariablePath = sExpandEnvVariablePath.Replace("%SystemDrive%", "C:");
                                        }
                                        // Every colon becomes '$' to form an administrative share
                                        // path. For example, server SRV1 with
                                        // C:\inetpub\logs\LogFiles gives C$\inetpub\logs\LogFiles,
                                        // and then \\SRV1\C$\inetpub\logs\LogFiles.
                                        sExpandEnvVariablePath = sExpandEnvVariablePath.Replace(":", "$");

                                        sIISLogLocation = "\\\\" + server.Name + "\\" + sExpandEnvVariablePath;
                                        string sWindowsSystemDirPath = Environment.SystemDirectory;

                                        XmlWriter2.WriteStartElement("IISInfo");
                                        // A non-empty template name takes precedence over the
                                        // agent name for the AgentName element.
                                        if (mIS.TemplateName != null && mIS.TemplateName != "")
                                        {
                                            XmlWriterHelper.WriteElement(this.XmlWriter2, "AgentName", mIS.TemplateName);
                                        }
                                        else
                                        {
                                            XmlWriterHelper.WriteElement(this.XmlWriter2, "AgentName", mIS.AgentName);
                                        }
                                        XmlWriterHelper.WriteElement(this.XmlWriter2, "FrontEndName", server.Name);
                                        XmlWriterHelper.WriteElement(this.XmlWriter2, "Location", sIISLogLocation);
                                        XmlWriter2.WriteEndElement();
                                    }
                                }
                            }
                            catch (Exception)
                            {
                                // The server is skipped.
                            }
                        }
                    }

                    XmlWriter2.WriteEndElement();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.Instance().LogError("IISSettingsCollector", "OnCollect()", ex.Message);
                }

                finally
                {
                    XmlWriter2.Flush();
                    XmlWriter2.Close();

                    // Rewound only after the writer has been flushed and closed, and before the
                    // client message is written out.
                    MessageLog.MessageStream.Position = 0;
                    if (mIS.objClientMessage != null)
                    {
                        string filename = mIS.objClientMessage.WriteToMSMQMessageToFile();
                        mIS.objClientMessage.Dispose();

                        // The using block disposes the stream when OnActivityLog returns, so the
                        // logger must finish reading it inside that call.
                        using (FileStream fs = new FileStream(filename, FileMode.Open))
                        {
                            if (activityLogger != null)
                            {
                                activityLogger.OnActivityLog(fs);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches exceptions raised in the finally block above, such as a failure to write
                // or open the message file.
                ErrorLogHost.ErrorLogger.Instance().LogError("IISSettingsCollector", "OnCollect", ex.Message);
            }

            return (true);
        }
    }
}
