/*
 * Reads the user names stored for the current job in TopUsersAndSites, resolves each through
 * EnsureUser on the site's web, and writes the resolved display name and e-mail back into that
 * table. It then writes a Data element with the scope "DetectTopSiteUsers", closes the writer and
 * rewinds the message stream. If a log writer exists, it disposes that writer and passes its log
 * file, reopened as a stream, to the ActivityLogged handler.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;

using Microsoft.SharePoint;

using ReportCollection;


namespace Collectors
{
    internal sealed class DetectTopSiteUsersCollector : CollectorBase
    {
        public DetectTopSiteUsersCollector(ReportRequestManager manager) : base("DetectTopSiteUsers", manager) { _manager = manager; }

        /// <summary>
        /// Returns true on every path, because all exceptions are caught and logged or skipped.
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                List<string> userNames = new List<string>();
                SqlConnection cnn = new System.Data.SqlClient.SqlConnection(_manager.JobConnectionString);
                SqlCommand cmd = new SqlCommand("select userName from TopUsersAndSites where jobId=@jobId", cnn);
                cmd.Parameters.AddWithValue("@jobId", _manager.JobID);
                cnn.Open();
                SqlDataReader rdr;
                rdr = cmd.ExecuteReader();
                SPSite site = new SPSite(_manager.SiteUrl);
                // All names are read into the list before the reader closes, since the update
                // commands below reuse the same connection.
                SPWeb web = site.OpenWeb(); while (rdr.Read()) { userNames.Add(rdr.GetString(0)); }
                rdr.Close();
                SPUser user;
                foreach (string s in userNames)
                {
                    try
                    {
                        // A name that EnsureUser cannot resolve, or a failed update, skips only
                        // that name.
                        user = web.EnsureUser(s);
                        // The update matches on UserName alone, so rows for that user under other
                        // job IDs are updated as well.
                        cmd = new SqlCommand("update TopUsersAndSites set DisplayName = @displayName , EMailId = @eMailId where UserName = @userName", cnn);
                        // A null name or e-mail is stored as an empty string.
                        cmd.Parameters.AddWithValue("@displayName", user.Name ?? string.Empty);
                        cmd.Parameters.AddWithValue("@eMailId", user.Email ?? string.Empty);
                        cmd.Parameters.AddWithValue("@userName", s);
                        cmd.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        continue;
                    }
                }
                web.Dispose();
                site.Dispose();
                cnn.Close();


                try
                {
                    XmlWriter2.WriteStartElement("Data");
                    XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "DetectTopSiteUsers");
                    XmlWriter2.WriteEndElement();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetLogger().LogError("DetectTopSiteUsers", "OnCollect", "Message", ex.Message);
                }
                finally
                {
                    XmlWriter2.Flush();
                    XmlWriter2.Close();
                    MessageLog.MessageStream.Position = 0;
                    if (_manager.LogWriter != null)
                    {
                        // The file name is taken before the log writer is disposed, and the file
                        // is then reopened with FileMode.Open for the handler.
                        String fileName = _manager.LogWriter.CurrentLogFileName();
                        _manager.LogWriter.Dispose();
                        FileStream fs = new FileStream(fileName, FileMode.Open);
                        if (ActivityLogged != null)
                        {
                            ActivityLogged.OnActivityLog(fs);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("DetectTopSiteUsers", "OnCollect", ex.Message);
            }
            return true;
        }

    }
}
