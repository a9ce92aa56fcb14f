/*
 * Emails scheduled report exports. ExporttoLocal writes a timestamped .xlsx into the config
 * folder, either by streaming a SQL query through XlsxExporter or by letting ExportForSchedule
 * load the report, then hands the file to SendEmail. EmailforLiveCompare skips the export and
 * mails a file that already exists. SendEmail builds a plain-text and an HTML view, each with a
 * fixed footer, attaches the file and sends it over SMTP, returning any error text through
 * ReportStatus. Both callers delete the file and its .zip sibling only after a successful send.
 */
using System;
using System.Linq;
using System.Net.Mail;
using System.Windows.Forms;
using System.IO;
using System.Text.RegularExpressions;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    public class EMailForSchedule
    {
        /// <summary>
        /// Task name given to the constructor; it is passed to every ExportForSchedule this
        /// instance creates.
        /// </summary>
        private string _taskName = "";
        /// <summary>
        /// Defaults to Eval and is copied onto each XlsxExporter (AgentLicenseType) and
        /// ExportForSchedule (cac) that ExporttoLocal creates. Because it is internal, code in the
        /// same assembly can change it before calling.
        /// </summary>
        internal EvalTypeEnum evalType = EvalTypeEnum.Eval;
        public EMailForSchedule(string taskName)
        {
            _taskName = taskName;
        }
        /// <summary>
        /// To retrieve SMTP server settings from xml
        /// </summary>
        public bool GetSMTPServerSettingsFromXML(ref string SMTPServerName, ref string FromAddress)
        {
            // Stays false unless ExportSettings.CreateInstance returns an object. In that case,
            // and on any exception, the two ref arguments keep the values the caller passed in.
            bool result = false;
            try
            {
                string configFolderPath = TaskManagerBase.ConfigFolderPath;
                ExportSettings export = ExportSettings.CreateInstance(false);
                if (export != null)
                {
                    SMTPServerName = export.exportSettings.EmailServer;
                    FromAddress = export.exportSettings.EmailAddress;
                    result = true;
                }

            }
            catch (Exception)
            {
                result = false;
            }
            return result;
        }
        /// <summary>
        /// Returns true in every case, even when the export or the mail fails; failures show only
        /// in the error log. senderName is used both as the From address and as its display name,
        /// and EvalRestriction is not read here.
        /// </summary>
        public bool ExporttoLocal(string reportName, int jobID, string senderName, string recipient, string subject, string body, string smtpServername, bool isZip,bool EvalRestriction, string filteredQuery)
        {
            try
            {
                DBConnectionString db = new DBConnectionString();
                string dbConnectionString = db.GetConnectionString();
                string configFolderPath = TaskManagerBase.ConfigFolderPath;

                // The stamp uses the 12-hour "hh" format with no AM/PM marker. A run at 14:05:09
                // and one at 02:05:09 on the same day therefore give the same name, for example
                // "<config>\Sites_<date>-02-05-09.xlsx".
                string fileName = string.Format("{0}\\{1}_{2}.xlsx", configFolderPath, reportName, DateTime.Now.ToString("yyyy-MM-dd-hh-mm-ss"));

                try
                {
                    // Only an exact empty string selects the built-in report logic. A null
                    // filteredQuery takes the else branch and is used as the command text.
                    if (filteredQuery == "")
                    {
                        // These five reports come from a summary table full-joined to a detail
                        // table, so rows from either side appear even without a match. Every other
                        // report name is exported by ExportForSchedule.LoadReportDetails.
                        if (reportName == "Disabled Users in AD" || reportName == "Deleted Users in AD" || reportName == "Limited Access Permissions" || reportName == "Content Type Utilization" || reportName == "Taxonomy Terms Utilization")
                        {
                            string SqlSelect = "";
                            if (reportName == "Disabled Users in AD")
                            {
                                 SqlSelect = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDisabledUsersInAD u full join ReportDisabledSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                            }
                            else if (reportName == "Taxonomy Terms Utilization")
                            {
                                SqlSelect = "Select u.[Term], u.[Term_Path], u.[Term_Set], u.[Group], u.[Term_Store], s.[URL], s.[Title], s.[List_URL], s.[Content_Type], s.[Column_Name] from ReportTaxonomyTermsUtilization u full join ReportTaxonomyTermsDetails s on u.[Term_ID]=s.[Term_ID]";
                            }
                            else if (reportName == "Content Type Utilization")
                            {
                                SqlSelect = "Select u.[Content_Type], u.[Parent_Name], u.[Group_Name], s.[URL], s.[Title], s.[List_Item_Usage_Count], s.[Total_List_Items_Count], s.[List_Items_Share] from ReportContentTypeUtilization u full join ReportSiteContentDetails s on u.[Content_Type_ID]= s.[Content_Type_ID]";
                            }
                            else if (reportName == "Limited Access Permissions")
                            {
                                SqlSelect = "Select u.[Login_Name], u.[Display_Name], u.[Account_Type], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Levels] from ReportLimitedAccessPermissions u full join ReportLimitedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                            }
                            else if (reportName == "Deleted Users in AD")
                            {
                                SqlSelect = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDeletedUsersInAD u full join ReportDeletedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                            }
                            System.Data.SqlClient.SqlDataReader reader = null;
                            System.Data.SqlClient.SqlCommand sqlcom = new System.Data.SqlClient.SqlCommand();
                            System.Data.SqlClient.SqlConnection connection = new System.Data.SqlClient.SqlConnection();
                            connection = new System.Data.SqlClient.SqlConnection(dbConnectionString);
                            connection.Open();

                            sqlcom = new System.Data.SqlClient.SqlCommand();
                            sqlcom.Connection = connection;
                            sqlcom.CommandText = SqlSelect;
                            reader = sqlcom.ExecuteReader();
                            XlsxExporter rDoc = new XlsxExporter();
                            rDoc.excelFileName = fileName;
                            rDoc.AgentLicenseType = evalType;
                            ExportForSchedule rExport = new ExportForSchedule(reportName,jobID, fileName, _taskName) { cac = evalType };
                            // The reader must still be open here because CreateWorksheetWithSql
                            // consumes it row by row. Headers come from ExportForSchedule even
                            // though that object does not load the data itself.
                            rDoc.CreateWorksheetWithSql(reportName, reader, rExport.GetReportExportHeaders());
                            reader.Close();
                            connection.Close();
                        }
                        else
                        {
                            ExportForSchedule rExport = new ExportForSchedule(reportName,jobID, fileName, _taskName) { cac = evalType };
                            // The argument is false, and this object is given the same fileName,
                            // so the mail step below expects the workbook at that path.
                            rExport.LoadReportDetails(false);
                        }
                    }
                    else
                    {
                        System.Data.SqlClient.SqlDataReader reader = null;
                        System.Data.SqlClient.SqlCommand sqlcom = new System.Data.SqlClient.SqlCommand();
                        System.Data.SqlClient.SqlConnection connection = new System.Data.SqlClient.SqlConnection();
                        connection = new System.Data.SqlClient.SqlConnection(dbConnectionString);
                        connection.Open();

                        sqlcom = new System.Data.SqlClient.SqlCommand();
                        sqlcom.Connection = connection;
                        // The caller's query runs as given, whatever the report name, and its
                        // columns are written under that report's headers.
                        sqlcom.CommandText = filteredQuery; 
                        reader = sqlcom.ExecuteReader();
                        XlsxExporter rDoc = new XlsxExporter();
                        rDoc.excelFileName = fileName;
                        rDoc.AgentLicenseType = evalType;
                        ExportForSchedule rExport = new ExportForSchedule(reportName,jobID, fileName, _taskName) { cac = evalType };
                        rDoc.CreateWorksheetWithSql(reportName, reader, rExport.GetReportExportHeaders());
                        reader.Close();
                        connection.Close();
                    }
                }
                catch (Exception)
                {
                    ;
                }
                // Derived from the workbook path: "C:\Cfg\Sites_x.xlsx" gives
                // "C:\Cfg\Sites_x.zip". It is passed to SendEmail and deleted after a send if it
                // exists.
                string zipFile = string.Format("{0}\\{1}.zip", Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName));
                string reportStatus = string.Empty;
                bool isMailSent = SendEmail(senderName, recipient, subject, body, smtpServername, fileName, isZip, zipFile, ref reportStatus, senderName);
                // On failure the workbook stays in the config folder, because deletion happens
                // only after a send.
                if (isMailSent)
                {
                    //Delete the excel file after mail sent done.
                    if (File.Exists(fileName))
                        File.Delete(fileName);

                    if (File.Exists(zipFile))
                        File.Delete(zipFile);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "exporttolocal", ex.Message);
            }

            return true;
        }
        /// <summary>
        /// Same mail-and-cleanup step as ExporttoLocal, but for a file the caller already exported.
        /// No result is returned, so a failed send leaves the file in place without telling the
        /// caller.
        /// </summary>
        public void EmailforLiveCompare(string exportFilePath,string senderName, string recipient, string subject, string body, string smtpServername, bool isZip)
        {
            string zipFile = string.Format("{0}\\{1}.zip", Path.GetDirectoryName(exportFilePath), Path.GetFileNameWithoutExtension(exportFilePath));
            string reportStatus = string.Empty;
            bool isMailSent = SendEmail(senderName, recipient, subject, body, smtpServername, exportFilePath, isZip, zipFile, ref reportStatus, senderName);
            if (isMailSent)
            {
                //Delete the excel file after mail sent done.
                if (File.Exists(exportFilePath))
                    File.Delete(exportFilePath);

                if (File.Exists(zipFile))
                    File.Delete(zipFile);
            }
        }
        /// <summary>
        /// Returns true only when SmtpClient.Send completes. ReportStatus is always overwritten in
        /// the finally block: empty on success, otherwise the collected error text.
        /// </summary>
        public bool SendEmail(string sender, string recipients, string subject, string body, string smtpServerName, string attachmentPath, bool IsZipNeeded, string ZipfilePathName, ref string ReportStatus, string SenderDisplayName)
        {
            bool result = false;
            string errorinfo = "";
            string smtpServername = string.Empty;
            try
            {
                string poweredByHTML = @"<br /><br /><br /><hr color=""#0000ff"" style=""font-size: 12pt; font-family: Times New Roman"" /><span style=""font-size: 10pt; font-family: Tahoma"">This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit </span><a href=""http://www.product-site.example/""><span style=""font-size: 10pt; font-family: Tahoma"">www.product-site.example</span></a><span style=""font-size: 10pt; font-family: Tahoma""> for updates and more products.</span>";
                string poweredByText = Environment.NewLine + Environment.NewLine + Environment.NewLine + "This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit www.product-site.example for updates and more products.";

                // Never set to true, so the attachment is always attachmentPath. IsZipNeeded and
                // ZipfilePathName do not change which file is sent.
                bool IsZipNeedforEmail = false;
                
                // A null or empty server name becomes the literal host name "Default", which
                // SmtpClient then tries to reach.
                if (string.IsNullOrEmpty(smtpServerName))
                {
                    smtpServerName = "Default";
                }
                smtpServername = smtpServerName;
                if (!string.IsNullOrEmpty(smtpServername))
                {

                    MailMessage mailMessage = new MailMessage();
                    if (!string.IsNullOrEmpty(SenderDisplayName))
                    {
                        mailMessage.From = new MailAddress(sender, SenderDisplayName);
                    }
                    else
                    {
                        mailMessage.From = new MailAddress(sender, sender);
                    }
                    string[] recipient = recipients.Split(';');
                    foreach (string recp in recipient)
                    {
                        if (!string.IsNullOrEmpty(recp))
                        {
                            mailMessage.To.Add(recp);
                        }
                    }
                    mailMessage.Subject = subject;
                    AlternateView plainView = AlternateView.CreateAlternateViewFromString(body + poweredByText, null, "text/plain");
                    // Only Environment.NewLine sequences become <br />. The body is not
                    // HTML-encoded, so markup in it is rendered as-is in the HTML view.
                    string htmlBody = body.Replace(Environment.NewLine, @"<br />");
                    AlternateView htmlView = AlternateView.CreateAlternateViewFromString(htmlBody + poweredByHTML, null, "text/html");

                    // The plain view is added before the HTML view. Mail clients generally prefer
                    // the last alternative they can render, so they will show the HTML version.
                    mailMessage.AlternateViews.Add(plainView);
                    mailMessage.AlternateViews.Add(htmlView);
                    mailMessage.Body = body;
                    Attachment mailAttachment = null;
                    if (IsZipNeedforEmail)
                    {
                        mailAttachment = new Attachment(ZipfilePathName);
                    }
                    else
                    {
                        mailAttachment = new Attachment(attachmentPath);
                    }
                    mailMessage.Attachments.Add(mailAttachment);
                try
                {
                    SmtpClient smtpClient = new SmtpClient(smtpServername);
                    smtpClient.Send(mailMessage);
                    result = true;
                        smtpClient = null;
                        // Disposing the attachment releases its file handle so the caller can
                        // delete the file afterwards. On the failure paths it is not disposed
                        // here.
                        mailAttachment.Dispose();
                        mailMessage.Attachments.Clear();
                    }
                    catch (SmtpFailedRecipientsException ex)
                    {
                        result = false;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail - SMTPException", ex.Message);
                        errorinfo = "Failed to deliver message to following recipients.";
                        for (int i = 0; i <= ex.InnerExceptions.Length-1; i++)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail - Failed to deliver message to "+ex.InnerExceptions[i].FailedRecipient, ex.Message);
                            errorinfo = errorinfo +Environment.NewLine+ ex.InnerExceptions[i].FailedRecipient;
                        }
                    }
                    catch (SmtpException smtpEx)
                    {
                        result = false;
                        errorinfo += smtpEx.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail - SMTPException", smtpEx.Message);
                    }
                    catch (Exception ex)
                    {
                        result = false;
                        errorinfo += ex.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail", ex.Message);
                    }
                }
                else
                {
                    errorinfo += "SMTP Server name is not set.";
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail", "SMTP Server name is not set.");
                    result = false;
                }
            }
            catch (Exception err)
            {
                result = false;
                errorinfo += err.Message;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EMailForSchedule", "SendEmail", errorinfo);
            }
            finally
            {
                ReportStatus = errorinfo;
            }
            return result;
        }
    }
}
