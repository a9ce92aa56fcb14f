/*
 * Exports a scheduled report to an .xlsx file in the config folder, uploads it to a site document
 * library, and deletes the local copy once the upload succeeds. The constructor used, task-based
 * or live-compare, decides which settings object later supplies the publish location, account and
 * overwrite option. PublishReport chooses between a SQL full-join export for five named reports
 * and the general ExportForSchedule path. It then hands the file to PublishFileToLibrary, which
 * opens the site, finds the list and folder, applies the overwrite rule and calls PublishFile to
 * upload. LiveComparePublish runs only the upload and cleanup, for a file that has already been
 * exported.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models
{
    public class PublishForSchedule
    {
        /// <summary>
        /// The report name picks the export branch in PublishReport and also becomes the local file
        /// name.
        /// </summary>
        private string _reportName;

        /// <summary>
        /// The license type is handed to both the worksheet exporter and ExportForSchedule. It
        /// stays Eval unless code in this assembly sets it before PublishReport runs.
        /// </summary>
        internal Common.EvalTypeEnum agentLicenseType = Common.EvalTypeEnum.Eval;

        private int _jobId;
        private string _taskName = "";
        /// <summary>
        /// Each constructor sets just one of _task and _liveCompareSettings. PublishFileToLibrary
        /// tests _task for null to decide which of the two to read.
        /// </summary>
        private TaskSettings _task;
        private LiveCompareSettings _liveCompareSettings;

        public PublishForSchedule(string reportName, int jobId, TaskSettings task, string taskName)
        {
            _reportName = reportName;
            _jobId = jobId;
            _task = task;
            _taskName = taskName;
        }

        public PublishForSchedule(string reportName, int jobId, LiveCompareSettings liveCompareSettings, string taskName)
        {
            _reportName = reportName;
            _jobId = jobId;
            _liveCompareSettings = liveCompareSettings;
            _taskName = taskName;
        }

        /// <summary>
        /// Export and upload failures are logged and swallowed by the inner handler, so the method
        /// returns normally and any local file stays in place. An exception thrown before the inner
        /// try, such as while building the export path, reaches the outer handler, which logs it
        /// and rethrows.
        /// </summary>
        public void PublishReport()
        {
            try
            {
                string settingsFilePath = TaskManagerBase.ConfigFolderPath;
                string exportFilePath = string.Empty;
                // The file sits in the config folder under the report's own name. For example, the
                // report "Disabled Users in AD" gives "<config folder>\Disabled Users in AD.xlsx".
                exportFilePath = string.Format("{0}\\{1}.xlsx", settingsFilePath, _reportName);
                try
                {
                    // These five reports are read straight from the database. Each query
                    // full-joins a summary table to a details table, so summary rows without
                    // details and detail rows without a summary both still appear, with empty
                    // columns from the missing side.
                    if (this._reportName == "Disabled Users in AD" || this._reportName == "Deleted Users in AD" || this._reportName == "Limited Access Permissions" || this._reportName == "Content Type Utilization" || this._reportName == "Taxonomy Terms Utilization")
                    {
                        string Querystr = "";

                        if (this._reportName == "Disabled Users in AD")
                        {
                            Querystr = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDisabledUsersInAD u full join ReportDisabledSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                        }
                        else if (this._reportName == "Taxonomy Terms Utilization")
                        {
                            Querystr = "Select u.[Term], u.[Term_Path], u.[Term_Set], u.[Group], u.[Term_Store], s.[URL], s.[Title], s.[List_URL], s.[Content_Type], s.[Column_Name] from ReportTaxonomyTermsUtilization u full join ReportTaxonomyTermsDetails s on u.[Term_ID]=s.[Term_ID]";
                        }
                        else if (this._reportName == "Content Type Utilization")
                        {
                            Querystr = "Select u.[Content_Type], u.[Parent_Name], u.[Group_Name], s.[URL], s.[Title], s.[List_Item_Usage_Count], s.[Total_List_Items_Count], s.[List_Items_Share] from ReportContentTypeUtilization u full join ReportSiteContentDetails s on u.[Content_Type_ID]= s.[Content_Type_ID]";
                        }
                        else if (this._reportName == "Limited Access Permissions")
                        {
                            Querystr = "Select u.[Login_Name], u.[Display_Name], u.[Account_Type], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Levels] from ReportLimitedAccessPermissions u full join ReportLimitedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                        }
                        else if (this._reportName == "Deleted Users in AD")
                        {
                            Querystr = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDeletedUsersInAD u full join ReportDeletedSiteDetails s on u.[Login_Name]= s.[Login_Name]";
                        }
                        SqlDataReader dr = null;
                        SqlCommand myCommand = new SqlCommand();
                        SqlConnection myConnection = new SqlConnection();
                        DBConnectionString dbConnectionString = new DBConnectionString();
                        // The connection string comes from DBConnectionString. The reader must
                        // stay open while the exporter walks it, so the reader and the connection
                        // are closed only after the worksheet has been written.
                        myConnection = new SqlConnection(dbConnectionString.GetConnectionString());
                        myConnection.Open();
                        myCommand = new SqlCommand();
                        myCommand.Connection = myConnection;
                        myCommand.CommandText = Querystr;
                        dr = myCommand.ExecuteReader();
                        Exporting.XlsxExporter xlsxExporter = new Exporting.XlsxExporter();
                        xlsxExporter.AgentLicenseType = agentLicenseType;
                        xlsxExporter.excelFileName = exportFilePath;
                        // Here ExportForSchedule only supplies the column headers for this report;
                        // the rows themselves come from the reader.
                        ExportForSchedule ExportSchedule = new ExportForSchedule(this._reportName, this._jobId, exportFilePath, _taskName)
                        {
                            publishAgentLicenseType = agentLicenseType
                        };
                        xlsxExporter.CreateWorksheetWithSql(this._reportName, dr, ExportSchedule.GetReportExportHeaders());
                        dr.Close();
                        myConnection.Close();
                    }
                    else
                    {

                        // For every other report, ExportForSchedule produces the export itself,
                        // given the same path that the upload below reads from.
                        ExportForSchedule ExportSchedule = new ExportForSchedule(this._reportName, this._jobId, exportFilePath, _taskName)
                        {
                            publishAgentLicenseType = agentLicenseType
                        };
                        ExportSchedule.LoadReportDetails(false);
                    }


                    // The local file is removed only when the upload reports success and the file
                    // is still there; otherwise it remains in the config folder.
                    if (this.PublishFileToLibrary(exportFilePath) && File.Exists(exportFilePath))
                    {
                        File.Delete(exportFilePath);
                    }

                }
                catch
                    (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishForSchedule", "PublishReport", ex.Message);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishForSchedule", "PublishReport", ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Publishes a file the caller has already exported and removes it on success, under the
        /// same rule as the end of PublishReport.
        /// </summary>
        public void LiveComparePublish(string exportFilePath)
        {
            if (this.PublishFileToLibrary(exportFilePath) && File.Exists(exportFilePath))
            {
                File.Delete(exportFilePath);
            }
        }

        /// <summary>
        /// Returns true only when PublishFile ran and succeeded. A missing folder, an unrecognized
        /// publish option, a skipped existing file or any exception all leave the result false.
        /// </summary>
        private bool PublishFileToLibrary(string localPath)
        {
            bool publishResult = false;
            ScheduleDetails publishSchOption = new ScheduleDetails();
            try
            {
                string publishURL = "";
                string webUrl = "";
                string fileName = "";
                if (_task != null)
                {
                    // A task-based instance reads its schedule from the task; a live-compare
                    // instance reads it from the live-compare settings.
                    publishSchOption = _task.ScheduleInfo;
                }
                else
                {
                    publishSchOption = _liveCompareSettings.ScheduleInfo;
                }
                // Trailing spaces are trimmed from both values. The file name gets ".xlsx"
                // appended unless it already contains that text anywhere, so "Weekly" becomes
                // "Weekly.xlsx" while "Weekly.xlsx" is kept as is.
                publishURL = publishSchOption.publishPath.TrimEnd();
                fileName = publishSchOption.publishFileName.TrimEnd();
                if (!fileName.Contains(".xlsx"))
                {
                    fileName = fileName + ".xlsx";
                }
                // The credential is looked up by the schedule's publish user name. The
                // authentication mode comes from the task's source site or, for live compare, from
                // the schedule's own publish setting.
                System.Net.ICredentials networkCredential = ProfileManagerBase.GetNetworkCredential(publishSchOption.publishUserName);
                HttpRequestManager requestManager = null;
                if (_task != null)
                {
                    requestManager = new HttpRequestManager(networkCredential, RemotingRequest.GetRequestParity(), _task.SourceSite.AuthenticationMode);
                }
                else
                {
                    requestManager = new HttpRequestManager(networkCredential, RemotingRequest.GetRequestParity(), _liveCompareSettings.ScheduleInfo.publishAuthendicationMode);
                }
                SPWeb iSPWeb = requestManager.Connect(publishURL, ref webUrl, null);
                SPList iList = null;
                // A blank list title means the list is located from the publish path itself;
                // otherwise it is looked up by title among the site's lists.
                if (publishSchOption.publishListTitle == "")
                    iList = iSPWeb.GetList(publishSchOption.publishPath);
                else
                {
                    iList = iSPWeb.Lists[publishSchOption.publishListTitle];
                }
                SPFolder iFolder = iSPWeb.GetFolder(publishURL);

                // Nothing is uploaded when the folder at the publish path does not exist.
                if (iFolder.Exists)
                {
                    // With "Do not overwrite", the upload happens only when GetFile returns null
                    // for the target path; any returned file object blocks it.
                    if (publishSchOption.publishOption == "Do not overwrite")
                    {
                        SPFile iFile = iSPWeb.GetFile(publishURL + "/" + fileName);
                        if (iFile == null)
                        {
                            publishResult = this.PublishFile(localPath, fileName, iList, publishSchOption);
                        }
                    }
                    else if (publishSchOption.publishOption == "Overwrite")
                    {
                        // "Overwrite" uploads without checking first, and for this option
                        // PublishFile deletes the existing file before saving.
                        publishResult = this.PublishFile(localPath, fileName, iList, publishSchOption);

                    }
                    else if (publishSchOption.publishOption == "Create a new version")
                    {
                        // For a new version, a returned file is uploaded over only when it exists
                        // and is not checked out. A null result means there is no file yet, so the
                        // upload goes ahead.
                        SPFile iFile = iSPWeb.GetFile(publishURL + "/" + fileName);
                        if (iFile != null)
                        {
                            if (iFile.Exists && !iFile.IsCheckedOut)
                                publishResult = this.PublishFile(localPath, fileName, iList, publishSchOption);
                        }
                        else
                        {
                            publishResult = this.PublishFile(localPath, fileName, iList, publishSchOption);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Any failure that reaches here is logged and reported as false, so the caller
                // keeps the local file.
                publishResult = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishForSchedule", "PublishFileToLibrary", exc.Message);
            }
            return publishResult;
        }

        /// <summary>
        /// Uploads the local file into the list under the given name and returns true once the save
        /// call completes. A missing local file returns false without touching the list, and an
        /// exception is logged and also gives false.
        /// </summary>
        private bool
            PublishFile(string localPath, string webFileName, SPList iList, ScheduleDetails _publishSchOption)
        {
            bool result = false;
            try
            {
                if (File.Exists(localPath))
                {
                    SPFile subFile = null;
                    // The server path joins the list's server-relative URL and the file name. For
                    // example, "/sites/team/Reports" and "Weekly.xlsx" give
                    // "/sites/team/Reports/Weekly.xlsx".
                    string filePath = iList.OriginalServerRelativeUrl + "/" + webFileName;
                    subFile = iList.GetFastFile(webFileName, filePath);
                    // Only the Overwrite option removes the existing file first; the other options
                    // save without deleting.
                    if (_publishSchOption.publishOption == "Overwrite")
                    {
                        subFile.Delete();
                    }
                    // The stream opened here is closed once the save returns.
                    using (FileStream localStream = File.OpenRead(localPath))
                    {
                        subFile.SaveBinary(localStream, "SPInsight published");
                    }
                    result = true;
                }
            }
            catch (Exception exc)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishForSchedule", "PublishFile", exc.Message);
            }
            return result;

        }
    }
}
