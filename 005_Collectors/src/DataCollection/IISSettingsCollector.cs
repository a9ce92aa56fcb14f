/*
 * Reports, for each server in the local SharePoint farm, where each IIS site on that server writes
 * its log files, as a UNC path built from the site's log directory. OnCollect opens each server's
 * IIS configuration remotely and writes one IISInfo element per site under a Data element with
 * scope IISSettingsAutoConfig. A server whose remote open or site read throws is skipped without
 * logging. The finally block then closes the message writer, rewinds the message stream and hands
 * the analysis log file, if there is one, to the broadcast callback.
 */
using Microsoft.SharePoint.Administration;
using Microsoft.Web.Administration;
using System;
using System.Linq;
using System.IO;
using AgentCore;

namespace DataCollection
{
    class IISSettingsCollector : DataCollectorBase
    {
        private ReportRequestManager m_Manager;

        #region Constructor

        public IISSettingsCollector(ReportRequestManager manager)
            : base("IISSettingsCollector", manager)
        {
            m_Manager = manager;
        }

        #endregion

        protected override bool OnCollect()
        {
            try
            {
                try
                {
                    SPServerCollection servers = SPFarm.Local.Servers;
                    if (servers != null && servers.Count > 0)
                    {
                        MessageWriter.WriteStartElement("Data");
                        MessageWriter.WriteElement<string >("Scope", "IISSettingsAutoConfig");
                        foreach (SPServer spserver in servers)
                            try
                            {
                                using (ServerManager manager = ServerManager.OpenRemote(spserver.Name))
                                {
                                    foreach (Site site in manager.Sites)
                                    {
                                        // Variables are expanded with this agent process's
                                        // environment, not the remote server's, and a variable the
                                        // local environment does not define is left as written.
                                        string logpath = System.Environment.ExpandEnvironmentVariables(site.LogFile.Directory);
                                        // A %SystemDrive% still present after expansion is mapped
                                        // to C: so that the next steps can build an administrative
                                        // share path.
                                        if (logpath.Contains("%SystemDrive%"))
                                            logpath = logpath.Replace("%SystemDrive%", "C:");
                                        // Turns the drive colon into the admin-share form. For
                                        // example, C:\inetpub\logs\LogFiles on server WFE1 becomes
                                        // \\WFE1\C$\inetpub\logs\LogFiles after the next line.
                                        logpath = logpath.Replace(":", "$");
                                        logpath = @"\\" + spserver.Name + @"\" + logpath;
                                        MessageWriter.WriteStartElement("IISInfo");
                                        // The agent URL is preferred as the reported agent name,
                                        // and the plain agent name is used only when the URL is
                                        // null or empty.
                                        if (m_Manager.AgentUrl != null && m_Manager.AgentUrl != "")
                                            MessageWriter.WriteElement<string>("AgentName", m_Manager.AgentUrl);
                                        else
                                            MessageWriter.WriteElement<string>("AgentName", m_Manager.AgentName);
                                        MessageWriter.WriteElement<string>("FrontEndName", spserver.Name);
                                        MessageWriter.WriteElement<string>("Location", logpath);
                                        MessageWriter.WriteEndElement();
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // An unreachable server or an unreadable site drops the rest of
                                // that server, but elements already written for it stay in the
                                // output.
                                continue;
                            }
                    }
                    MessageWriter.WriteEndElement();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("IISSettingsCollector", "OnCollect()", ex.Message);
                }
                finally
                {
                    MessageWriter.Flush();
                    MessageWriter.Close();
                    Streams.MessageStream.Position = 0;
                    if (m_Manager.AnalyzeDataLog != null)
                    {
                        string fName = m_Manager.AnalyzeDataLog.GetFileName();
                        m_Manager.AnalyzeDataLog.Dispose();
                        FileStream fileSteam = new FileStream(fName, FileMode.Open);
                        if (BroadcastCallback != null)
                            BroadcastCallback.OnActivityLog(fileSteam);
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches failures raised inside the finally block, such as the log file failing
                // to open.
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("IISSettingsCollector", "OnCollect", ex.Message);
            }
            // Failures are only logged, so the collector reports success in every case.
            return true;
        }
    }
}
