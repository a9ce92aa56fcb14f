/*
 * Builds an Excel export of a report or of a live comparison and mails it over SMTP, optionally
 * zipped first. The two export entry points start background tasks that read SQL Server data
 * (directly or through exporter and report classes) and write a timestamped .xlsx file under the
 * user app data folder. They then call SendEmail, delete the .xlsx and .zip after a successful
 * send, and otherwise show the status text in a message box on the UI dispatcher.
 * ZipFilesAndFolders, AddFilesAndFolder and AddFileToZip share the zipRootPath field, which
 * decides each entry's name inside the package, so one instance should build one zip at a time.
 * GetSMTPServerSettingsFromXML reads the server and sender address from the stored export
 * settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Mail;
using System.Windows;
using System.IO;
using System.IO.Packaging;
using System.Xml;
using System.Xml.Serialization;
using System.Windows.Controls;
using System.Data.OleDb;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Exporting;
using Pelvera.SPInsight.Pages;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using System.Windows.Threading;
using System.Threading.Tasks;
using System.Data.Entity;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using ErrorLog = Pelvera.Windows.Application.Logging.ErrorLog;
using ExportSettings = Pelvera.SPInsight.Core.Models.ExportSettings;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Callers set _reportName and _taskName before exporting, because the background tasks read
    /// them to find agent license types and a fallback task name.
    /// </summary>
    public class EmailFile
    {
        #region Email Function

        /// <summary>
        /// Used as the last fallback for the report's task name when the view supplies none, and as
        /// the name passed to LiveCompareSettings.CreateInstance in the live comparison export.
        /// </summary>
        public string _reportName = "";
        /// <summary>
        /// Passed to TaskSettings.CreateInstance in ExporttoLocal to find the task's source agent,
        /// whose license type is stamped on the export.
        /// </summary>
        public string _taskName = "";

        public ReportType _reportType;

        /// <summary>
        /// Directory prefix cut from each file's full path to form its entry name in the zip.
        /// ZipFilesAndFolders resets it for every item before AddFilesAndFolder reads it.
        /// </summary>
        private string zipRootPath = string.Empty;

        /// <summary>
        /// Label written with every error log entry from this class, except the outer catch of
        /// ExporttoLocal, which uses its own literal.
        /// </summary>
        private string logSource = "EmailFile";

        /// <summary>
        /// Fills the two ref arguments from ExportSettings.CreateInstance(false) and returns true
        /// only when an instance came back. Any exception is caught and yields false without a log
        /// entry. On false the ref values keep whatever the caller passed in.
        /// </summary>
        public bool GetSMTPServerSettingsFromXML(ref string SMTPServerName, ref string FromAddress)
        {
            bool result = false;
            try
            {
                ExportSettings exportSetitings = ExportSettings.CreateInstance(false);

                if (exportSetitings != null)
                {
                    SMTPServerName = exportSetitings.exportSettings.EmailServer;
                    FromAddress = exportSetitings.exportSettings.EmailAddress;
                    result = true;
                }
            }
            catch (Exception e)
            {
                result = false;
            }
            return result;
        }
        /// <summary>
        /// Returns true only when SmtpClient.Send completes. Whatever the outcome, ReportStatus
        /// receives the accumulated error text in the finally block, so it is empty after a
        /// success. recipients is a semicolon-separated list, and attachmentPath may list several
        /// paths separated by semicolons when IsZipNeeded is set. If SenderDisplayName is empty,
        /// the sender address is also used as the display name.
        /// </summary>
        public bool SendEmail(string sender, string recipients, string subject, string body, string smtpServerName, string attachmentPath, bool IsZipNeeded, string ZipfilePathName, ref string ReportStatus, string SenderDisplayName)
        {
            string serverName = string.Empty;
            MailMessage Msg;
            Attachment attachment;
            SmtpClient Client;
            bool returnValue = false;
            bool Iszipsucessful = false;
            string msgbox = string.Empty;
            string Cansendmail = string.Empty;
            Char semicolon = ';';

            // HTML footer appended only to the HTML alternate view, after the caller's body.
            var strbody = "<br /><br /><br /><hr color=\"#0000ff\" style=\"font-size: 12pt; font-family: Times New Roman\" /><span style=\"font-size: 10pt; font-family: Tahoma\">This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit </span><a href=\"http://www.product-updates.example/\"><span style=\"font-size: 10pt; font-family: Tahoma\">www.product-updates.example</span></a><span style=\"font-size: 10pt; font-family: Tahoma\"> for updates and more products.</span>";
            // Plain-text footer appended only to the plain alternate view, separated from the body
            // by three line breaks.
            var smtpbody = (Environment.NewLine + Environment.NewLine + Environment.NewLine + "This is automatically generated mail from Dockit SharePoint Manager v1.0. Please visit www.product-updates.example for updates and more products.");

            try
            {

                Iszipsucessful = false;
                // A null or empty server name becomes the literal host "Default", which is then
                // handed to SmtpClient as the SMTP host.
                if (string.IsNullOrEmpty(smtpServerName))
                {
                    smtpServerName = "Default";
                }
                serverName = smtpServerName;

                if (!string.IsNullOrEmpty(serverName))
                {
                    Msg = new MailMessage();

                    if (!string.IsNullOrEmpty(SenderDisplayName))
                    {
                        // MailAddress throws on a malformed sender. The outer catch then records
                        // the message in the status and the method returns false.
                        Msg.From = new MailAddress(sender, SenderDisplayName);
                    }
                    else
                        Msg.From = new MailAddress(sender, sender);

                    // sendemail to multiple recipients
                    string[] recipientList = recipients.Split(semicolon);
                    foreach (string rcpt in recipientList)
                    {
                        if (!string.IsNullOrEmpty(rcpt) && rcpt != " ")
                            Msg.To.Add(rcpt);
                    }

                    Msg.Subject = subject;
                    // Two alternate views let the mail client choose the format. The HTML copy
                    // turns Environment.NewLine into <br /> so line breaks in the caller's body
                    // survive in HTML.
                    AlternateView plainView = AlternateView.CreateAlternateViewFromString(body + smtpbody, null, "text/plain");
                    string htmlBody = body.Replace(Environment.NewLine, "<br />");
                    AlternateView htmlView = AlternateView.CreateAlternateViewFromString(htmlBody + strbody, null, "text/html");

                    Msg.AlternateViews.Add(plainView);
                    Msg.AlternateViews.Add(htmlView);

                    Msg.Body = body;

                    // Zipping runs only on request. When it is not requested or returns false,
                    // attachmentPath itself is attached as a single file path.
                    if (IsZipNeeded)
                    {
                        Iszipsucessful = ZipFilesAndFolders(attachmentPath, ZipfilePathName);
                    }
                    // ZipFilesAndFolders reports true even when some files inside failed, because
                    // those errors are only logged in AddFileToZip.
                    if (Iszipsucessful)
                    {
                        attachment = new Attachment(ZipfilePathName);
                    }
                    else
                    {
                        attachment = new Attachment(attachmentPath);
                    }
                    Msg.Attachments.Add(attachment);

                    try
                    {
                        // A new client is created for each send. Send is synchronous, so when it
                        // returns the message has been handed to the server.
                        Client = new SmtpClient(serverName);
                        Client.Send(Msg);



                        returnValue = true;
                        Client = null;
                        // Disposing the attachment releases its handle on the file, which lets
                        // ExporttoLocal delete the .xlsx and .zip right after a successful send.
                        attachment.Dispose();
                        Msg.Attachments.Clear();

                    }
                    catch (SmtpFailedRecipientsException smtpEx)
                    {
                        returnValue = false;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail - SMTPException", smtpEx.Message);

                        // The status becomes a heading line followed by one line per failed
                        // recipient. For example, two failed addresses give three lines.
                        Cansendmail = "Failed to deliver message to following recipients.";
                        // Walks every inner exception, from index 0 to Length - 1, logging and
                        // listing each failed address.
                        for (int i = 0; i <= smtpEx.InnerExceptions.Length - 1; i++)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail - Failed to deliver message to " + smtpEx.InnerExceptions[i].FailedRecipient, smtpEx.Message);
                            Cansendmail = Cansendmail + Environment.NewLine + smtpEx.InnerExceptions[i].FailedRecipient;
                        }
                    }
                    catch (SmtpException smtpEx)
                    {
                        returnValue = false;
                        // Other SMTP errors append their message to the status; += keeps any
                        // earlier text.
                        Cansendmail += smtpEx.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail - SMTPException", smtpEx.Message);
                    }
                    catch (Exception ex)
                    {
                        returnValue = false;
                        Cansendmail += ex.Message;
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail", ex.Message);
                    }
                }

                else
                {
                    // Reached only when serverName is empty after the "Default" substitution
                    // above.
                    Cansendmail += "SMTP Server name is not set.";
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail", "SMTP Server name is not set.");

                    returnValue = false;
                }

            }
            catch (Exception ex)
            {
                // Catches errors raised while building the message, such as a bad sender address
                // or a problem creating the attachment, before the send is attempted.
                returnValue = false;
                Cansendmail += ex.Message;
                ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "SendEmail", Cansendmail);
            }
            finally
            {
                // Runs on every path, so the caller's status string always reflects this call.
                ReportStatus = Cansendmail;
            }
            return returnValue;

        }
        /// <summary>
        /// itemToZip is a semicolon-separated list of files and directories. Each directory is
        /// added recursively with names relative to that directory, so the directory's own name is
        /// not part of the entry. Each file is added at the package root by its name. For example,
        /// C:\Out holding a.xlsx and sub\b.txt yields entries for a.xlsx and sub\b.txt. Paths that
        /// are neither file nor directory are skipped silently. Returns true once the package is
        /// flushed and closed.
        /// </summary>
        public bool ZipFilesAndFolders(string itemToZip, string zipFilePath)
        {

            bool SuccessStatus = false;
            FileInfo itemToZipInfo;
            System.IO.Packaging.Package zipFilePackage = null;
            char[] semi = { ';' };

            try
            {
                #region Code

                SuccessStatus = false;


                if (!string.IsNullOrEmpty(zipFilePath))
                {
                    try
                    {
                        // Deleting an old zip first makes the package start empty. If the delete
                        // fails, it is logged and the existing package is reopened below, and
                        // AddFileToZip replaces any part with the same name.
                        if (File.Exists(zipFilePath))
                        {
                            File.Delete(zipFilePath);
                        }
                    }
                    catch (Exception e)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "ZipFilesAndFolders", e.Message);
                    }

                }

                // System.IO.Packaging writes a zip that also carries its own content-types part. A
                // null or empty path makes Open throw, and the catch below returns false.
                zipFilePackage = System.IO.Packaging.Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite);


                // Empty pieces from doubled or trailing semicolons match neither Directory.Exists
                // nor File.Exists and add nothing.
                string[] itemsToZip = itemToZip.Split(semi);

                foreach (string item in itemsToZip)
                {
                    // add each item to zip
                    if (Directory.Exists(item))
                    {
                        // For a directory, the root is the directory itself, so its contents are
                        // named relative to it.
                        zipRootPath = item;
                        AddFilesAndFolder(item, zipFilePackage);
                    }
                    else if (File.Exists(item))
                    {
                        itemToZipInfo = new FileInfo(item);
                        // For a single file, the root is its parent folder, so the entry name is
                        // just the file name.
                        zipRootPath = itemToZipInfo.Directory.FullName;
                        AddFilesAndFolder(item, zipFilePackage);
                    }

                }

                SuccessStatus = true;
                // Flush and Close write the package to disk; the zip is not usable until this
                // runs.
                zipFilePackage.Flush();
                zipFilePackage.Close();
                zipFilePackage = null;

                #endregion

            }
            catch (Exception e)
            {
                SuccessStatus = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "ZipFilesAndFolders", e.Message);
            }

            return SuccessStatus;
        }
        /// <summary>
        /// Walks a directory depth first, adding its files and then recursing into each
        /// subdirectory, or adds a single file. Every entry name is cut from the full path by
        /// removing zipRootPath plus one separator character, so zipRootPath must be a prefix of
        /// every path handled. The try covers the whole call: an error in one subdirectory's call
        /// is logged there and its parent goes on with the next sibling.
        /// </summary>
        public void AddFilesAndFolder(string itemToZip, Package zipFilePackage)
        {
            string zipPath = string.Empty;
            try
            {
                if (Directory.Exists(itemToZip))
                {
                    if (Directory.GetFiles(itemToZip).Length > 0)
                    {
                        foreach (string file in Directory.GetFiles(itemToZip))
                        {
                            // Example: with root C:\Data (length 7) and file C:\Data\r.xlsx
                            // (length 14), Substring(8, 6) gives r.xlsx.
                            zipPath = file.Substring(zipRootPath.Length + 1, file.Length - zipRootPath.Length - 1);
                            AddFileToZip(zipPath, file, zipFilePackage);
                        }
                    }
                    if (Directory.GetDirectories(itemToZip).Length > 0)
                    {
                        foreach (string subItemToZip in Directory.GetDirectories(itemToZip))
                        {
                            AddFilesAndFolder(subItemToZip, zipFilePackage);
                        }
                    }
                }
                else if (File.Exists(itemToZip))
                {
                    // Same cut as above for a single file. With its parent folder as root, only
                    // the file name is left.
                    zipPath = itemToZip.Substring(zipRootPath.Length + 1, itemToZip.Length - zipRootPath.Length - 1);
                    AddFileToZip(zipPath, itemToZip, zipFilePackage);
                }
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "AddFilesAndFolder", e.Message);
            }

        }
        /// <summary>
        /// Writes one file into the package as a part named from zipPath. An existing part with the
        /// same name is replaced. Errors are logged and not rethrown, so a failed file just leaves
        /// that entry out.
        /// </summary>
        public void AddFileToZip(string zipPath, string sourceFilePath, Package zipFilePackage)
        {

            string stZipPathFinal = string.Empty;
            //The content type of the package part being added, for example text/xml indicates that the added part is XML.
            string contentType = string.Empty;

            try
            {

                //calculation of valid zip path
                if (zipPath.Contains(" ") == true)
                {
                    // Spaces in the entry name become underscores before the part URI is built;
                    // for example, "My Report.xlsx" becomes "My_Report.xlsx".
                    stZipPathFinal = zipPath.Replace(" ", "_");
                }
                else
                {
                    stZipPathFinal = zipPath;
                }

                //	Creating the URI for the destination part.
                //	For example, if the new part is named "Zip_Entry.txt" and is placed in the root of your package, its URI will be: "/Zip_Entry.txt".

                Uri partUriEachFileToZip = System.IO.Packaging.PackUriHelper.CreatePartUri(new Uri(stZipPathFinal, UriKind.Relative));




                //	Remove the part if it already exists in the package.
                if (zipFilePackage.PartExists(partUriEachFileToZip))
                {
                    // Deleting first lets CreatePartUri's name be reused, because CreatePart
                    // throws when the part already exists.
                    zipFilePackage.DeletePart(partUriEachFileToZip);
                }


                //	Reset zip Content Type
                contentType = "application/zip";



                //Define content type for known file stream
                switch (Path.GetExtension(sourceFilePath).ToLower())
                {
                    case ".xml":
                        contentType = "text/xml";
                        break;
                    case ".txt":
                        contentType = "text/plain";
                        break;
                    case ".rtf":
                        contentType = "application/rtf";
                        break;
                    case ".gif":
                        contentType = "image/gif";
                        break;
                    case ".jpeg":
                        contentType = "image/jpeg";
                        break;
                    case ".tiff":
                        contentType = "image/tiff";
                        break;
                    case ".pdf":
                        contentType = "application/pdf";
                        break;
                    case ".xls":
                        contentType = "text/richtext";
                        break;
                    case ".doc":
                    case ".docx":
                    case ".ppt":
                        break;
                    default:
                        contentType = "application/octet-stream";
                        break;
                }

                //	Create the destination part
                //	Creates a part within the package. The Uri and content type are set.
                //	The System.IO.Packaging.CompressionOption compresses the part to keep files small in size.

                PackagePart destPackagePart = zipFilePackage.CreatePart(partUriEachFileToZip, contentType, CompressionOption.Normal);

                //	Copy the source file to the destination part

                byte[] buffer = File.ReadAllBytes(sourceFilePath);
                //Writes the contents of the file to the destination part.
                destPackagePart.GetStream().Write(buffer, 0, buffer.Length);
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "AddFileToZip", e.Message);
            }
        }
        public bool ExporttoLocal(string reportProperties, int jobID, string senderName, string recipient, string subject, string body, string smtpServername, bool isZip, bool EvalRestriction, string filteredQuery, ViewResult view)
        {
            Task.Run(async () =>
            {
                try
                {
                    #region Exporttolocal

                    // The same connection string serves the license lookup, the SQL reads and the
                    // exporters below.
                    var connectionstring = new DBConnectionString();

                    string connectionString = connectionstring.GetConnectionString();

                    EvalTypeEnum evalType = EvalTypeEnum.None;

                    TaskSettings task = TaskSettings.CreateInstance(this._taskName, "");
                    if (task != null)
                    {
                        if (task.SourceAgent != null)
                        {
                            using (var sourceDb = new SharePointContext(connectionString))
                            {
                                // Looks up the provisioned agent row matching the task's source
                                // agent name and port. If no row matches, the cast on the next
                                // line dereferences null and the outer catch ends the task without
                                // mailing.
                                var sourceagentdetail = sourceDb.ProvisionAgents.Where(m => m.ServerName == task.SourceAgent.AgentName && m.Port == task.SourceAgent.AgentPortNumber).FirstOrDefault();
                                evalType = (EvalTypeEnum)sourceagentdetail.LicenseType;
                            }
                        }

                    }
                    string appdatapath = TaskManagerBase.UserAppDataPath;
                    bool isCancelled = false;
                    string exportFilePath = string.Empty;

                    // The path has the form <appdata>\<report>_yyyy-MM-dd-hh-mm-ss.xlsx. hh is the
                    // 12-hour clock, so the name carries no AM/PM marker.
                    exportFilePath = string.Format("{0}\\{1}_{2}.xlsx", appdatapath, reportProperties, DateTime.Now.ToString("yyyy-MM-dd-hh-mm-ss"));

                    try
                    {
                        if (filteredQuery == "")
                        {
                            // These five reports join a summary table to a detail table with a
                            // full join, so summary rows without details and detail rows without a
                            // summary both appear.
                            if (reportProperties == "Disabled Users in AD" || reportProperties == "Deleted Users in AD" || reportProperties == "Limited Access Permissions" || reportProperties == "Content Type Utilization" || reportProperties == "Taxonomy Terms Utilization")
                            {

                                string sql = "";

                                if (reportProperties == "Disabled Users in AD")
                                    sql = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDisabledUsersInAD u full join ReportDisabledSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                                else if (reportProperties == "Taxonomy Terms Utilization")
                                    sql = "Select u.[Term], u.[Term_Path], u.[Term_Set], u.[Group], u.[Term_Store], s.[URL], s.[Title], s.[List_URL], s.[Content_Type], s.[Column_Name] from ReportTaxonomyTermsUtilization u full join ReportTaxonomyTermsDetails s on u.[Term_ID]=s.[Term_ID]";
                                else if (reportProperties == "Content Type Utilization")
                                    sql = "Select u.[Content_Type], u.[Parent_Name], u.[Group_Name], s.[URL], s.[Title], s.[List_Item_Usage_Count], s.[Total_List_Items_Count], s.[List_Items_Share] from ReportContentTypeUtilization u full join ReportSiteContentDetails s on u.[Content_Type_ID]= s.[Content_Type_ID]";
                                else if (reportProperties == "Limited Access Permissions")
                                    sql = "Select u.[Login_Name], u.[Display_Name], u.[Account_Type], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Levels] from ReportLimitedAccessPermissions u full join ReportLimitedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                                else if (reportProperties == "Deleted Users in AD")
                                    sql = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDeletedUsersInAD u full join ReportDeletedSiteDetails s on u.[Login_Name]= s.[Login_Name]";

                                SqlDataReader exportFuncSqlReader = null;
                                SqlCommand excelDbTaskAccountSqlCmd = new SqlCommand();
                                SqlConnection excelDbTaskAccountSqlCon = new SqlConnection();
                                List<string> columnNames = new List<string>();
                                excelDbTaskAccountSqlCon = new SqlConnection(connectionString);
                                excelDbTaskAccountSqlCon.Open();
                                excelDbTaskAccountSqlCmd = new SqlCommand();
                                excelDbTaskAccountSqlCmd.Connection = excelDbTaskAccountSqlCon;
                                excelDbTaskAccountSqlCmd.CommandText = sql;
                                exportFuncSqlReader = excelDbTaskAccountSqlCmd.ExecuteReader();
                                XlsxExporter excelExporter = new XlsxExporter();

                                excelExporter.excelFileName = exportFilePath;

                                excelExporter.AgentLicenseType = evalType;

                                ReportResultDetails gridDataSource = new ReportResultDetails(reportProperties, jobID, exportFilePath, view);

                                // Task name priority: the live-compare task name if set, then the
                                // task selected in the filter drop-down, then view.filterName,
                                // then _reportName.
                                if ((view != null) && (view.liveCompareSettings != null) && view.liveCompareSettings.TaskName != null && view.liveCompareSettings.TaskName != "")
                                    gridDataSource.taskName = view.liveCompareSettings.TaskName;
                                else if ((view != null) && (view.exportOptions != null) && view.exportOptions.ddlFilterTask.selectedItem != null)
                                    gridDataSource.taskName = view.exportOptions.ddlFilterTask.selectedItem.TaskName;
                                else if ((view != null) && (view.filterName != ""))
                                    gridDataSource.taskName = view.filterName;
                                else
                                    gridDataSource.taskName = _reportName;

                                gridDataSource.agentlicenseType = evalType;

                                // The worksheet is written from the open reader, with column
                                // headers supplied by the report details. That is why the reader
                                // and connection are closed only after this call.
                                excelExporter.CreateWorksheetWithSql(reportProperties, exportFuncSqlReader, gridDataSource.GetReportExportHeaders());

                                exportFuncSqlReader.Close();
                                excelDbTaskAccountSqlCon.Close();

                            }
                            else if (reportProperties == "SharePoint Snapshot")
                            {
                                // This branch touches WPF controls and shows a dialog, so it runs
                                // on the UI dispatcher, and awaiting the operation waits until the
                                // action has finished.
                                await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    ProgressStatusDialog progressStatusDialog = new ProgressStatusDialog();

                                    if (view.pageMain.Children.Count > 0)
                                    {
                                        InventoryViewForm _page = view.pageMain.Children[0] as InventoryViewForm;
                                        if (_page != null)
                                        {
                                            if (_page.inventoryViewerGrid.Children.Count > 0)
                                            {
                                                InventoryViewerTreeView tii = _page.inventoryViewerGrid.Children[0] as InventoryViewerTreeView;

                                                if (tii != null)
                                                {
                                                    // Assumes a tree node is selected, since its
                                                    // properties are read without a null check.
                                                    var selectedTreeNode = tii.tvReportData.SelectedItem as TreeViewItemData;

                                                    // Zero stands for "no parent" when the selected node
                                                    // is at the top of the tree.
                                                    int parentId = 0;
                                                    if (selectedTreeNode.CurrentParent != null)
                                                    {
                                                        parentId = selectedTreeNode.CurrentParent.UniqueId.Value;
                                                    }

                                                    using (XlsxExporter _exporter = new XlsxExporter(progressStatusDialog, connectionString, exportFilePath, jobID, selectedTreeNode.NodeType, ExportType.SwitchPage, selectedTreeNode.UniqueId, parentId, selectedTreeNode.IsContainer, Product.EvalType))
                                                    {
                                                        progressStatusDialog.ShowDialog(async () => await _exporter.ExportExcel());
                                                    }
                                                }
                                            }
                                        }

                                    }
                                    // Only this branch can set isCancelled. The mail step below is
                                    // skipped when the user cancelled the progress dialog.
                                    isCancelled = progressStatusDialog.Cts.IsCancellationRequested;
                                }));
                            }
                            else
                            {
                                // resultType Export and exportFilePath are handed to the report
                                // details. The mail step later attaches whatever exists at
                                // exportFilePath.
                                ReportResultDetails gridDataSource = new ReportResultDetails(reportProperties, jobID, exportFilePath, view);
                                gridDataSource.agentlicenseType = evalType;
                                gridDataSource.resultType = ResultType.Export;

                                if ((view != null) && (view.liveCompareSettings != null) && view.liveCompareSettings.TaskName != null && view.liveCompareSettings.TaskName != "")
                                    gridDataSource.taskName = view.liveCompareSettings.TaskName;
                                else if ((view != null) && (view.exportOptions != null) && view.exportOptions.ddlFilterTask.selectedItem != null)
                                    gridDataSource.taskName = view.exportOptions.ddlFilterTask.selectedItem.TaskName;
                                else if ((view != null) && (view.filterName != ""))
                                    gridDataSource.taskName = view.filterName;
                                else
                                    gridDataSource.taskName = _reportName;

                                await gridDataSource.LoadReportDetails();
                            }
                        }
                        else
                        {
                            Dictionary<string, string> ExcelColumns = new Dictionary<string, string>();

                            SqlDataReader Excelreader = null;
                            SqlCommand excelDbTaskAccountSqlCmd = new SqlCommand();
                            SqlConnection excelDbTaskAccountSqlCon = new SqlConnection();

                            List<string> columnNames = new List<string>();

                            excelDbTaskAccountSqlCon = new SqlConnection(connectionString);
                            excelDbTaskAccountSqlCon.Open();

                            excelDbTaskAccountSqlCmd = new SqlCommand();
                            excelDbTaskAccountSqlCmd.Connection = excelDbTaskAccountSqlCon;


                            excelDbTaskAccountSqlCmd.CommandText = filteredQuery;
                            // The filtered query is expected to reference @jobId. Its value comes
                            // from view.jobId, so view must be non-null on this path.
                            excelDbTaskAccountSqlCmd.Parameters.AddWithValue("@jobId", view.jobId);


                            Excelreader = excelDbTaskAccountSqlCmd.ExecuteReader();

                            XlsxExporter excelExporter = new XlsxExporter();

                            excelExporter.excelFileName = exportFilePath;

                            excelExporter.AgentLicenseType = evalType;

                            ReportResultDetails gridDataSource = new ReportResultDetails(reportProperties, jobID, exportFilePath, view);
                            gridDataSource.agentlicenseType = evalType;

                            if ((view != null) && (view.liveCompareSettings != null) && view.liveCompareSettings.TaskName != null && view.liveCompareSettings.TaskName != "")
                                gridDataSource.taskName = view.liveCompareSettings.TaskName;
                            else if ((view != null) && (view.exportOptions != null) && view.exportOptions.ddlFilterTask.selectedItem != null)
                                gridDataSource.taskName = view.exportOptions.ddlFilterTask.selectedItem.TaskName;

                            else if ((view != null) && (view.filterName != ""))
                                gridDataSource.taskName = view.filterName;
                            else
                                gridDataSource.taskName = _reportName;

                            excelExporter.CreateWorksheetWithSql(reportProperties, Excelreader, gridDataSource.GetReportExportHeaders());

                            Excelreader.Close();
                            excelDbTaskAccountSqlCon.Close();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any export failure is logged and the task ends here, so nothing is
                        // mailed.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "ExporttoLocal", ex.Message);
                        return;
                    }

                    if (isCancelled == false)
                    {
                        string reportStatus = string.Empty;
                        bool sendEmail;
                        // The zip sits beside the export with the same base name; for example,
                        // ...\Report_stamp.xlsx gives ...\Report_stamp.zip.
                        string zipFilePathName = string.Format(@"{0}\{1}.zip", Path.GetDirectoryName(exportFilePath), Path.GetFileNameWithoutExtension(exportFilePath));

                        // senderName serves both as the sender address and as its display name.
                        sendEmail = SendEmail(senderName, recipient, subject, body, smtpServername, exportFilePath, isZip, zipFilePathName, ref reportStatus, senderName);

                        if (sendEmail)
                        {
                            // Both files are removed only after a successful send. SendEmail has
                            // already disposed the attachment, so the files are not held open.
                            if (File.Exists(exportFilePath))
                                File.Delete(exportFilePath);

                            if (File.Exists(zipFilePathName))
                                File.Delete(zipFilePathName);
                        }
                        else
                        {
                            // The message box must be shown on the UI thread, so it is dispatched
                            // there with SendEmail's status text.
                            await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                MessageBox.Show(reportStatus, "Send E-mail", MessageBoxButton.OK, MessageBoxImage.Error);
                            }));

                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // Catches failures outside the inner export block, such as the task or agent
                    // lookup and the mail step.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("Emailfile", "exporttolocal", ex.Message);
                }
            });
            return true;

        }
        /// <summary>
        /// Same flow as ExporttoLocal, but always exports a live comparison of the given tree nodes
        /// through the exporter's CompareExcel. It also returns true immediately while the work
        /// runs on a background task. License types are looked up for both compared sites, and the
        /// mail step runs only if the progress dialog was not cancelled.
        /// </summary>
        public bool ExporttoLocalForLiveCompare(List<SPTreeNodeInformation> informations, SPTreeNodeType nodeType, string senderName, string recipient, string subject, string body, string smtpServername, bool isZip)
        {
            Task.Run(async () =>
            {
                #region Exporttolocal

                Home home = null;
                // MainWindow is a UI-thread object, so it is fetched through the dispatcher and
                // later used as the owner of the error message box.
                await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                {
                    home = App.Current.MainWindow as Home;
                }));

                try
                {
                    #region Code
                    var connectionstring = new DBConnectionString();

                    string connectionString = connectionstring.GetConnectionString();

                    EvalTypeEnum Entity1AgentLicenseType = EvalTypeEnum.None;
                    EvalTypeEnum Entity2AgentLicenseType = EvalTypeEnum.None;

                    // The settings loaded for _reportName must contain at least two SiteDetails
                    // entries. Indexes 0 and 1 are read for the two compared sides, and each
                    // side's agent license type is looked up separately.
                    LiveCompareSettings livecompareDetails = LiveCompareSettings.CreateInstance(_reportName, "T301");
                    if (livecompareDetails != null)
                    {
                        string entity1AgentName = livecompareDetails.SiteDetails[0].SourceAgent.AgentName;
                        string entity2AgentName = livecompareDetails.SiteDetails[1].SourceAgent.AgentName;
                        string entity1AgentPort = livecompareDetails.SiteDetails[0].SourceAgent.AgentPortNumber;
                        string entity2AgentPort = livecompareDetails.SiteDetails[1].SourceAgent.AgentPortNumber;

                        using (var sourceDb = new SharePointContext(connectionString))
                        {
                            var agentdetailfromentity1 = sourceDb.ProvisionAgents.Where(m => m.ServerName == entity1AgentName && m.Port == entity1AgentPort).FirstOrDefault();

                            // If no provisioned agent row matches, the cast dereferences null and
                            // the catch below logs it, so nothing is exported or mailed.
                            Entity1AgentLicenseType = (EvalTypeEnum)agentdetailfromentity1.LicenseType;
                        }
                        using (var sourceDb = new SharePointContext(connectionString))
                        {
                            var agentdetailfromentity2 = sourceDb.ProvisionAgents.Where(m => m.ServerName == entity2AgentName && m.Port == entity2AgentPort).FirstOrDefault();

                            Entity2AgentLicenseType = (EvalTypeEnum)agentdetailfromentity2.LicenseType;
                        }

                    }


                    string appDataPath = TaskManagerBase.UserAppDataPath;


                    bool isCancelled = false;
                    string exportFilePath = string.Empty;


                    // Uses the fixed base name LiveComparison with the same 12-hour timestamp
                    // format as ExporttoLocal.
                    exportFilePath = string.Format("{0}\\{1}_{2}.xlsx", appDataPath, "LiveComparison", DateTime.Now.ToString("yyyy-MM-dd-hh-mm-ss"));


                    await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        ProgressStatusDialog progressStatusDialog = new ProgressStatusDialog();
                        // The exporter receives both sides' license types before CompareExcel
                        // starts, and the whole step runs on the UI dispatcher because it shows a
                        // dialog.
                        using (XlsxExporter _exporter = new XlsxExporter(progressStatusDialog, connectionString, exportFilePath, informations, nodeType, Product.EvalType))
                        {
                            _exporter.entity1AgentLicenseType = Entity1AgentLicenseType;
                            _exporter.entity2AgentLicenseType = Entity2AgentLicenseType;
                            progressStatusDialog.ShowDialog(async () => await _exporter.CompareExcel());
                        }

                        // Read after ShowDialog returns. A cancelled dialog stops the mail step
                        // below.
                        isCancelled = progressStatusDialog.Cts.IsCancellationRequested;

                    }));
                    if (isCancelled == false)
                    {

                        string reportStatus = string.Empty;
                        bool sendEmail;
                        string zipFilePathName = string.Format(@"{0}\{1}.zip", Path.GetDirectoryName(exportFilePath), Path.GetFileNameWithoutExtension(exportFilePath));

                        // The mail, cleanup and error display follow ExporttoLocal. The only
                        // differences are that the message box has the main window as owner and
                        // uses a different caption.
                        sendEmail = SendEmail(senderName, recipient, subject, body, smtpServername, exportFilePath, isZip, zipFilePathName, ref reportStatus, senderName);

                        if (sendEmail)
                        {
                            if (File.Exists(exportFilePath))
                                File.Delete(exportFilePath);

                            if (File.Exists(zipFilePathName))
                                File.Delete(zipFilePathName);
                        }
                        else
                        {
                            await App.Current.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                MessageBox.Show(home, reportStatus, "Dockit SharePoint Manager", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK);
                            }));

                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog(logSource, "ExporttoLocalForLiveCompare", ex.Message);
                }

                #endregion
            });
            return true;

        }

        #endregion
    }
}
