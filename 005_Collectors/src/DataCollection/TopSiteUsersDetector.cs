/*
 * Fills in display names and e-mail addresses for the user names recorded for this job in the
 * TopUsersAndSites table. OnCollect reads the job's user names into a list and resolves each one
 * through EnsureUser on the web opened from the request's site URL. It then writes the user's name
 * and e-mail back to the table, skipping any user that fails to resolve or update. Finally it
 * writes a Data element with scope DetectTopSiteUsers and runs the closing sequence that closes
 * the writer and passes the analysis log to the callback.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using Microsoft.SharePoint;
using System.IO;
using AgentCore;

namespace DataCollection
{
    class TopSiteUsersDetector : DataCollectorBase
    {
        private ReportRequestManager m_Manager1;

        #region Constructor

        public TopSiteUsersDetector(ReportRequestManager manager)
            : base("DetectTopSiteUsers", manager)
        {
            m_Manager1 = manager;
        }

        #endregion

        protected override bool OnCollect()
        {
            try
            {
                List<string> list = new List<string>();
                SqlConnection myCon = new SqlConnection(m_Manager1.DataConnectionString);
                SqlCommand sqlCmd = new SqlCommand("select userName from TopUsersAndSites where jobId=@jobId", myCon);
                sqlCmd.Parameters.AddWithValue("@jobId", m_Manager1.JobID);
                myCon.Open();
                SqlDataReader dr1 = sqlCmd.ExecuteReader();
                // to fetch webApplications relevant site collection
                SPSite Site = new SPSite(m_Manager1.SiteUrl);
                SPWeb Web = Site.OpenWeb();
                while (dr1.Read())
                {
                    list.Add(dr1.GetString(0));
                }
                // The names are buffered and the reader closed before any update runs, because a
                // connection without multiple active result sets cannot execute another command
                // while a reader is open on it.
                dr1.Close();

                foreach (string eachUserName in list)
                {
                    try
                    {
                        // EnsureUser resolves the login and adds it to the web's users if it is
                        // missing, so a name that cannot be resolved throws and is skipped by the
                        // empty catch.
                        SPUser user = Web.EnsureUser(eachUserName);
                        // The update matches on UserName alone, so rows with that name from every
                        // job receive the same display name and e-mail.
                        SqlCommand updateCmd = new SqlCommand("update TopUsersAndSites set DisplayName = @displayName , EMailId = @email where UserName = @userName", myCon);
                        // Null values are replaced with empty strings so that each parameter
                        // always carries a value.
                        updateCmd.Parameters.AddWithValue("@displayName", (object)user.Name ?? string.Empty);
                        updateCmd.Parameters.AddWithValue("@email", (object)user.Email ?? string.Empty);
                        updateCmd.Parameters.AddWithValue("@userName", (object)eachUserName ?? string.Empty);
                        updateCmd.ExecuteNonQuery();

                    }
                    catch (Exception ex) { }
                }
                Web.Dispose();
                Site.Dispose();
                myCon.Close();
                try
                {
                    MessageWriter.WriteStartElement("Data");
                    MessageWriter.WriteElement<string>("Scope", "DetectTopSiteUsers");
                    MessageWriter.WriteEndElement();
                }
                catch (Exception ex)
                {
                    ErrorLogHost.ErrorLogger.GetInstance().LogMessage("DetectTopSiteUsers", "OnCollect", "Message", ex.Message);
                }
                finally
                {
                    MessageWriter.Flush();
                    MessageWriter.Close();

                    Streams.MessageStream.Position = 0;
                    if (m_Manager1.AnalyzeDataLog != null)
                    {
                        string fName = m_Manager1.AnalyzeDataLog.GetFileName();
                        m_Manager1.AnalyzeDataLog.Dispose();
                        FileStream fileSteam = new FileStream(fName, FileMode.Open);
                        if (BroadcastCallback != null)
                            BroadcastCallback.OnActivityLog(fileSteam);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().LogMessage("DetectTopSiteUsers", "OnCollect", ex.Message);
            }
            // Returns true even when the query or the message fails, and errors appear only in the
            // log.
            return true;
        }
    }
}
