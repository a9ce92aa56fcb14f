/*
 * Sends report files by SMTP email, optionally packing them into a zip package first, and builds
 * and mails a live-comparison Excel workbook. ExporttoLocalForLiveCompare looks up the two agents'
 * license types, writes the workbook and hands it to SendEmail. SendEmail may call
 * ZipFilesAndFolders, which walks each item through AddFilesAndFolder and AddFileToZip. The zipDir
 * field is shared state: ZipFilesAndFolders sets it before each AddFilesAndFolder call, and every
 * part name is worked out from it. Errors are written to the error log and swallowed, so callers
 * learn the outcome only from the bool results and the ReportStatus out-text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Mail;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    public class EmailFile
    {
        /// <summary>
        /// Passed with the fixed key "T301" to LiveCompareSettings.CreateInstance. It must be set
        /// before calling ExporttoLocalForLiveCompare, or the settings are looked up under an empty
        /// name.
        /// </summary>
        public string _reportName = "";
        /// <summary>
        /// Base folder of the item being zipped, which is cut off the front of each file path to
        /// form its entry name. For example, with zipDir "C:\r" the file "C:\r\s\f.txt" becomes the
        /// entry "s\f.txt".
        /// </summary>
        private string zipDir = string.Empty;

        /// <summary>
        /// Copies the email server and sender address from the export settings into the ref
        /// arguments and returns true whenever a settings instance is obtained. It does not check
        /// whether the copied values are empty.
        /// </summary>
        public bool GetSMTPServerSettingsFromXML(ref string SMTPServerName, ref string FromAddress)
        {
            bool isSMTPServerSettingsExist = false;
            try
            {
                string configFilePath = TaskManagerBase.ConfigFolderPath;
                ExportSettings exportSettings = ExportSettings.CreateInstance(false);
                // When no settings instance comes back, the ref arguments keep their incoming
                // values and the method returns false.
                if (exportSettings != null)
                {
                    SMTPServerName = exportSettings.exportSettings.EmailServer;
                    FromAddress = exportSettings.exportSettings.EmailAddress;
                    isSMTPServerSettingsExist = true;
                }
                
            }
            catch (Exception ex)
            {
                isSMTPServerSettingsExist = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EmailFile", "GetSMTPServerSettingsFromXML", ex.Message);
            }
            return isSMTPServerSettingsExist;
        }
        string classname = "EmailFile";
        /// <summary>
        /// Builds one message with plain-text and HTML views plus a single attachment, then sends
        /// it through an SmtpClient created for the given host. It returns true only when Send
        /// completes without throwing. Every failure path adds to the status text, and the finally
        /// block always copies that text to ReportStatus, so callers can show it either way.
        /// </summary>
        public bool SendEmail(string sender, string recipients, string subject, string body, string smtpServerName, string attachmentPath, bool IsZipNeeded, string ZipfilePathName, ref string ReportStatus, string SenderDisplayName)
        {
            string SMTPServerName = string.Empty;
            MailMessage mailMessage;
            Attachment messageAttachment;
            SmtpClient smtpclient;
            bool isEmailSent = false;
            string attachmentType = string.Empty;
            bool isFileZipped = false;
            char[] delimiters = { ';' };
            string reportstatus = string.Empty;

            // Footer appended to the HTML view; the plain-text view gets the matching text version
            // below.
            string publicDisclosureInfoInHTML = "<br /><br /><br />" +
            "<hr color=\"#0000ff\" style=\"font-size: 12pt; font-family: Times New Roman\" />" +
            "<span style=\"font-size: 10pt; font-family: Tahoma\">This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit </span>" +
            "<a href=\"http://www.pelvera.com/\"><span style=\"font-size: 10pt; font-family: Tahoma\">www.pelvera.com</span></a>" +
            "<span style=\"font-size: 10pt; font-family: Tahoma\"> for updates and more products.</span>";


            string publicDisclosureInfoInText = System.Environment.NewLine + System.Environment.NewLine + System.Environment.NewLine +
            "This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit www.pelvera.com for updates and more products.";
            try
            {
                reportstatus = string.Empty;

                // An empty or null server name is replaced by "Default", which is then used as the
                // SMTP host name, so SMTPServerName is never empty at the check below.
                if (string.IsNullOrEmpty(smtpServerName))
                {
                    smtpServerName = "Default";
                }


                SMTPServerName = smtpServerName;
                if (!string.IsNullOrEmpty(SMTPServerName))
                {
                    mailMessage = new MailMessage();
                    if (!string.IsNullOrEmpty(SenderDisplayName))
                    {
                        // With no display name given, the sender address itself is used as the
                        // display name.
                        mailMessage.From = new MailAddress(sender, SenderDisplayName);
                    }
                    else
                    {
                        mailMessage.From = new MailAddress(sender, sender);
                    }

                    string[] recipientarray = recipients.Split(delimiters);
                    foreach (string reciever in recipientarray)
                    {
                        if (!string.IsNullOrEmpty(reciever) && reciever != " ")
                        {
                            mailMessage.To.Add(reciever);
                        }
                    }
                    mailMessage.Subject = subject;

                    var textView = AlternateView.CreateAlternateViewFromString(body + publicDisclosureInfoInText,
                    null, "text/plain");
                    // The HTML view uses the same body with each Environment.NewLine turned into a
                    // line break tag. The body text is otherwise inserted unchanged into the HTML.
                    string tempbody = body.Replace(System.Environment.NewLine, "<br />");
                    var htmlView = AlternateView.CreateAlternateViewFromString(tempbody + publicDisclosureInfoInHTML, null, "text/html");

                    mailMessage.AlternateViews.Add(textView);
                    mailMessage.AlternateViews.Add(htmlView);

                    // Body is set as well as the two alternate views; mail clients that read
                    // alternate views use those instead.
                    mailMessage.Body = body;


                    // When zipping is requested but fails, the code falls back to attaching
                    // attachmentPath itself. It is passed unchanged as a single file path, even
                    // though ZipFilesAndFolders accepts a ';'-separated list.
                    if (IsZipNeeded)
                    {
                        isFileZipped = ZipFilesAndFolders(attachmentPath, ZipfilePathName);
                    }
                    if (isFileZipped)
                    {
                        messageAttachment = new Attachment(ZipfilePathName);
                    }
                    else
                    {
                        messageAttachment = new Attachment(attachmentPath);
                    }
                    mailMessage.Attachments.Add(messageAttachment);

                    // Send errors are handled here so each kind adds its own text to the status.
                    // Errors from building the message, such as a bad address or a missing
                    // attachment file, reach the outer catch instead.
                    try
                    {
                        smtpclient = new SmtpClient(SMTPServerName);
                        smtpclient.Send(mailMessage);
                        isEmailSent = true;
                        // clean up
                        smtpclient = null;
                        // Disposing the attachment after a successful send releases its file,
                        // which lets ExporttoLocalForLiveCompare delete the workbook and zip
                        // afterwards.
                        messageAttachment.Dispose();
                        mailMessage.Attachments.Clear();
                    }
                    catch (SmtpFailedRecipientsException ex)
                    {
                        isEmailSent = false;

                        ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail - SMTPException", ex.Message);
                        // Each failed recipient is added on its own line after this heading. For
                        // example, two failures give the heading followed by two address lines.
                        reportstatus = "Failed to deliver message to following recipients.";
                        for (int i = 0; i <= ex.InnerExceptions.Length - 1; i++)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail - Failed to deliver message to " + ex.InnerExceptions[i].FailedRecipient, ex.Message);
                            reportstatus = reportstatus + System.Environment.NewLine + ex.InnerExceptions[i].FailedRecipient;

                        }
                    }
                    catch (SmtpException smtpEx)
                    {
                        isEmailSent = false;
                        reportstatus += smtpEx.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail - SMTPException", smtpEx.Message);
                    }

                    catch (Exception ex)
                    {
                        isEmailSent = false;
                        reportstatus += ex.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail", ex.Message);
                    }
                }
                else
                {
                    reportstatus += "SMTP Server name is not set.";
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail", "SMTP Server name is not set.");
                    isEmailSent = false;
                }
            }
            catch (Exception ex)
            {
                isEmailSent = false;
                reportstatus += ex.Message;
                ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "SendEmail", reportstatus);
            }
            finally
            {
                // Runs on every path, so the caller's status is replaced even when the send
                // succeeds, in which case it becomes empty.
                ReportStatus = reportstatus;
            }
            return isEmailSent;
        }
        /// <summary>
        /// Rebuilds zipFilePath from scratch and adds each ';'-separated item that exists as a
        /// directory or file; anything else is skipped silently. It returns true once every item
        /// has been processed and the package is closed. Failures while adding single files are
        /// logged inside the helpers and do not change that result.
        /// </summary>
        public bool ZipFilesAndFolders(string itemToZip, string zipFilePath)
        {
            FileInfo fileInfo;
            char[] delimiters = { ';' };
            System.IO.Packaging.Package zipFilePackage = null;
            bool isZippedSuccessfully = false;
            try
            {
                isZippedSuccessfully = false;

                //Delete the existing file to rezip
                if (!string.IsNullOrEmpty(zipFilePath))
                {
                    // A failed delete is only logged. Package.Open with OpenOrCreate then opens
                    // the old package, and AddFileToZip replaces any part that has the same name.
                    try
                    {
                        if (File.Exists(zipFilePath))
                        {
                            File.Delete(zipFilePath);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "ZipFilesAndFolders", ex.Message);
                    }
                }
                zipFilePackage = System.IO.Packaging.Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite);
                string[] filestozip = itemToZip.Split(delimiters);
                foreach (string fileItem in filestozip)
                {
                    if (Directory.Exists(fileItem))
                    {
                        // For a directory, zipDir is the directory itself, so entry names start
                        // below it and the directory's own name is not part of them.
                        zipDir = fileItem;
                        AddFilesAndFolder(fileItem, zipFilePackage);

                    }
                    else if (File.Exists(fileItem))
                    {
                        fileInfo = new FileInfo(fileItem);
                        // For a single file, zipDir is its parent folder, so the entry name is
                        // just the file name.
                        zipDir = fileInfo.Directory.FullName;
                        AddFilesAndFolder(fileItem, zipFilePackage);
                    }
                }
                isZippedSuccessfully = true;
                // Flush and Close write the package to disk. The zip is complete only after this
                // point, which is why SendEmail attaches it only on a true result.
                zipFilePackage.Flush();
                zipFilePackage.Close();
                zipFilePackage = null;
            }
            catch (Exception ex)
            {
                isZippedSuccessfully = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "ZipFilesAndFolders", ex.Message);
            }
            return isZippedSuccessfully;
        }
        /// <summary>
        /// Recursively adds a directory's files first and then its subdirectories, with every entry
        /// relative to the same zipDir, so the folder structure below zipDir is kept. Directories
        /// that contain no files produce no entry. Any exception ends the current call after
        /// logging, and entries already added stay in the package.
        /// </summary>
        public void AddFilesAndFolder(string itemToZip, System.IO.Packaging.Package zipFilePackage)
        {
            string subFileDirectory = string.Empty;
            try
            {
                if (Directory.Exists(itemToZip))
                {
                    if (Directory.GetFiles(itemToZip).Length > 0)
                    {
                        foreach (string fileInDirectory in Directory.GetFiles(itemToZip))
                        {
                            // Skips zipDir plus one separator character. This relies on every path
                            // here starting with zipDir, which holds because each path comes from
                            // enumerating below it.
                            subFileDirectory = fileInDirectory.Substring(zipDir.Length + 1, (fileInDirectory.Length - zipDir.Length - 1));
                           
                            AddFileToZip(subFileDirectory, fileInDirectory, zipFilePackage);
                        }
                    }
                    if (Directory.GetDirectories(itemToZip).Length > 0)
                    {
                        foreach (string subDirectory in Directory.GetDirectories(itemToZip))
                        {
                            AddFilesAndFolder(subDirectory, zipFilePackage);
                        }
                    }
                }
                else if (File.Exists(itemToZip))
                {
                    subFileDirectory = itemToZip.Substring(zipDir.Length + 1, (itemToZip.Length - zipDir.Length - 1));
                    
                    AddFileToZip(subFileDirectory, itemToZip, zipFilePackage);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "AddFilesAndFolder", ex.Message);
            }
        }
        /// <summary>
        /// Writes one file into the package as a compressed part. Spaces in the entry name become
        /// underscores before the part URI is built, and an existing part with the same URI is
        /// deleted first so that zipping again replaces it.
        /// </summary>
        public void AddFileToZip(string zipPath, string sourceFilePath, System.IO.Packaging.Package zipFilePackage)
        {
            string path = string.Empty;
            string attachmentType = string.Empty;
            try
            {
                if (zipPath.Contains(" "))
                {
                    path = zipPath.Replace(" ", "_");
                }
                else
                {
                    path = zipPath;
                }
                System.Uri partUri = System.IO.Packaging.PackUriHelper.CreatePartUri(new Uri(
                   path, UriKind.Relative));
                if ((zipFilePackage.PartExists(partUri) == true))
                    zipFilePackage.DeletePart(partUri);

                // Extensions are compared in lower case. The .doc, .docx and .ppt cases keep this
                // initial value, and any extension not listed gets application/octet-stream.
                attachmentType = "application/zip";

                //Get the content type based on the file
                switch (Path.GetExtension(sourceFilePath).ToLower())
                {
                    case ".xml":
                        attachmentType = "text/xml";
                        break;
                    case ".txt":
                        attachmentType = "text/plain";
                        break;
                    case ".rtf":
                        attachmentType = "application/rtf";
                        break;
                    case ".gif":
                        attachmentType = "image/gif";
                        break;
                    case ".jpeg":
                        attachmentType = "image/jpeg";
                        break;
                    case ".tiff":
                        attachmentType = "image/tiff";
                        break;
                    case ".pdf":
                        attachmentType = "application/pdf";
                        break;
                    case ".xls":
                        attachmentType = "text/richtext";
                        break;
                    case ".doc":
                        break;
                    case ".docx":
                        break;
                    case ".ppt":
                        break;
                    default:
                        attachmentType = "application/octet-stream";
                        break;
                }



                //Add the Content part to Package
                System.IO.Packaging.PackagePart packagePart = zipFilePackage.CreatePart(partUri,
                    attachmentType,
                                System.IO.Packaging.CompressionOption.Normal);
                // The whole source file is read into memory and written to the part stream in a
                // single write.
                byte[] byt = File.ReadAllBytes(sourceFilePath);
                packagePart.GetStream().Write(byt, 0, byt.Length);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "AddFileToZip", ex.Message);
            }
        }

        /// <summary>
        /// Finds the license types of the two agents named in the saved live-compare settings and
        /// exports the comparison to a timestamped workbook in the user's app-data folder. It then
        /// mails the workbook, zipped when isZip is set, and deletes the local files only when the
        /// send succeeds. Any exception is logged and the method returns false.
        /// </summary>
        public async Task<bool> ExporttoLocalForLiveCompare(List<SPTreeNodeInformation> informations,
            SPTreeNodeType nodeType, string senderName, string recipient, string subject, string body,
            string smtpServername, bool isZip)
        {
            bool isEmailSent = false;
            try
            {
                DBConnectionString dBConnectionString = new DBConnectionString();
                string conn = dBConnectionString.GetConnectionString();
                // Both license types stay Eval when no settings instance is returned.
                EvalTypeEnum entity1AgentType = EvalTypeEnum.Eval;
                EvalTypeEnum entity2AgentType = EvalTypeEnum.Eval;
                LiveCompareSettings settings = LiveCompareSettings.CreateInstance(_reportName, "T301");
                if (settings != null)
                {
                    // Index 0 is treated as the first site's agent and index 1 as the second, so
                    // the settings need at least two site entries.
                    var entity1AgentName = settings.SiteDetails[0].SourceAgent.AgentName;
                    var entity2AgentName = settings.SiteDetails[1].SourceAgent.AgentName;
                    var entity1AgentPort = settings.SiteDetails[0].SourceAgent.AgentPortNumber;
                    var entity2AgentPort = settings.SiteDetails[1].SourceAgent.AgentPortNumber;

                    using (SharePointContext spContext = new SharePointContext(conn))
                    {
                        // Agents are matched on both server name and port, and the first match in
                        // ProvisionAgents is taken.
                        var entity1Agent = spContext.ProvisionAgents.FirstOrDefault(m => m.ServerName == entity1AgentName && m.Port == entity1AgentPort);
                        entity1AgentType = (EvalTypeEnum)entity1Agent.LicenseType;
                        var entity2Agent = spContext.ProvisionAgents.FirstOrDefault(m => m.ServerName == entity2AgentName && m.Port == entity2AgentPort);
                        entity2AgentType = (EvalTypeEnum)entity2Agent.LicenseType;

                    }
                }
                string exportFolderPath = TaskManagerBase.UserAppDataPath;


                string excelFilePath = string.Empty;

                // The file name is "LiveComparison_" followed by a
                // year-month-day-hour-minute-second stamp. The hour uses the 12-hour "hh" format
                // without AM/PM, so two exports whose times match on that clock get the same name.
                excelFilePath = string.Format("{0}\\{1}_{2}.xlsx",
                   exportFolderPath, "LiveComparison", DateTime.Now.ToString("yyyy-MM-dd-hh-mm-ss"));
                using (XlsxExporter excelWorkbookService = new XlsxExporter(null, conn, excelFilePath, informations, nodeType, Product.EvalType))
                {
                    excelWorkbookService.entity1AgentLicenseType = entity1AgentType;
                    excelWorkbookService.entity2AgentLicenseType = entity2AgentType;

                    await excelWorkbookService.CompareExcel();
                }
                // The zip path uses the workbook's folder and base name with a .zip extension; for
                // example, "X\LiveComparison_S.xlsx" gives "X\LiveComparison_S.zip".
                string zipFilePath = string.Format("{0}\\{1}.zip",
                   Path.GetDirectoryName(excelFilePath),
                   Path.GetFileNameWithoutExtension(excelFilePath));
                    
                string reportStatus = string.Empty;
                // senderName is used both as the sender address and as its display name. The
                // status text returned through reportStatus is not used here.
                isEmailSent = SendEmail(senderName, recipient, subject, body, smtpServername, excelFilePath, isZip, zipFilePath, ref reportStatus, senderName);

                #region Clear LiveComparison Files After Email Send 
                // On a failed send, the workbook and any zip are left in the app-data folder.
                if (isEmailSent)
                {
                    if (File.Exists(excelFilePath))
                    {
                        File.Delete(excelFilePath);
                    }
                    if (File.Exists(zipFilePath))
                    {
                        File.Delete(zipFilePath);
                    }
                }
                #endregion
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(classname, "ExporttoLocalForLiveCompare", ex.Message);
            }

            return isEmailSent;

        }
    }
}
