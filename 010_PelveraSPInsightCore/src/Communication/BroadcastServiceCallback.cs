namespace Pelvera.SPInsight.Core.Communication
{
    using System;
    using System.IO;
    using System.Xml.XPath;
    using System.Linq;
    using System.ServiceModel;
    using System.Threading;
    using Pelvera.SPInsight.Core;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Common;
    using System.Threading.Tasks;
    using System.Collections.Generic;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.ProcessManagement;
    using Pelvera.SPInsight.Core.Models;
    using System.Data.SqlClient;
    using System.Globalization;
    using DataModels = Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// Callback handler
    /// </summary>
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Reentrant, UseSynchronizationContext = false)]
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
    {
        /// <summary>
        /// event raised when the reset event completed.
        /// </summary>
        static AutoResetEvent _myResetEvent;

        /// <summary>
        /// chart core
        /// </summary>
        static ChartCore lineChartCore;

        /// <summary>
        /// Data Collector
        /// </summary>
        static IDataCollector dataCollector;

        /// <summary>
        /// liveCompare
        /// </summary>
        static LiveCompare liveCompareModel;

        /// <summary>
        /// task runner process core object
        /// </summary>
        static TaskRunnerCore _runnerCore;

        /// <summary>
        /// object lock
        /// </summary>
        private static readonly object _lock = new object();

        /// <summary>
        /// public stream reader
        /// </summary>
        public StreamReader _streamReader;
               
        /// <summary>
        /// activity log header fields
        /// </summary>
        public ActivityLogField _activityLogField;
        
        /// <summary>
        /// common operations process
        /// </summary>
        public CommonFunctions common;

        /// <summary>
        /// database connection strings
        /// </summary>
        DBConnectionString dbConnString = new DBConnectionString();
        
        /// <summary>
        /// Common App data path
        /// </summary>
        private static string _commonAppDataPath = String.Empty;

        public bool CanContinue;

        private long _processedCount;

        /// <summary>
        /// Gets the CommonAppDataPath for the application.
        /// </summary>        
        public static string CommonAppDataPath
        {
            // The folder is created on every read, so a folder deleted while the process runs is
            // created again.
            get
            {
                if (String.IsNullOrEmpty(_commonAppDataPath))
                {
                    // The path is computed once, and the result is kept in a static field shared
                    // by all instances.
                    _commonAppDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), @"GenC2\Tasks");
                }

                if (!Directory.Exists(_commonAppDataPath))
                {
                    Directory.CreateDirectory(_commonAppDataPath);
                }

                return _commonAppDataPath;
            }
        }

        public List<ErrorActivityLog> ActivityLogList = new List<ErrorActivityLog>();

        #region constructors

        /// <summary>
        /// Each constructor sets a static field, so the most recently constructed callback replaces
        /// the value for every instance.
        /// </summary>
        public BroadcastServiceCallback(AutoResetEvent myResetEvent)
        {
            _myResetEvent = myResetEvent;
        }

        public BroadcastServiceCallback()
        {

        }

        public BroadcastServiceCallback(LiveCompare Compare)
        {
            liveCompareModel = Compare;
        }

        public BroadcastServiceCallback(IDataCollector dataCollector)
        {
            BroadcastServiceCallback.dataCollector = dataCollector;              
        }

        /// <summary>
        /// Constructor to get TaskRunner core
        /// </summary>
        /// <param name="Core"></param>
        public BroadcastServiceCallback(TaskRunnerCore Core)
        {
            // CommonFunctions is built only here. Other constructors leave common null until
            // GetUpdatedVisitedDate creates it.
            _runnerCore = Core;
            common = new CommonFunctions(_runnerCore);
        }

        public BroadcastServiceCallback(ChartCore lineChart)
        {
            lineChartCore = lineChart;
        }

        #endregion constructors
        
        /// <summary>
        /// Copy the source stream to destination.
        /// </summary>
        /// <param name="source">Inputstream</param>
        /// <param name="destination">out stream</param>
        /// <returns>returns true if the copy operation finished</returns>
        public bool Copy(Stream source, Stream destination)
        {
            // The copy is synchronous and either finishes or throws, so true is the only value
            // returned.
            source.CopyTo(destination);
            return true;
        }

        /// <summary>
        /// called when the activity log stream.
        /// </summary>
        /// <param name="reader"></param>
        public void OnActivityLog(Stream reader)
        {
            try
            {                
                string activityLogDataString = String.Empty;

                StreamReader streamReader = new StreamReader(reader);
                activityLogDataString = streamReader.ReadToEnd();
                // Encoding to ASCII replaces every non-ASCII character with '?', so the copy on
                // disk is not a byte-for-byte image of the received log.
                byte[] data = System.Text.Encoding.ASCII.GetBytes(activityLogDataString);
                
                MemoryStream actualStream = new MemoryStream(data);

                string filePath = TaskManagerBase.CommonUserDataPath + @"\ActivityLog";
                if (!Directory.Exists(filePath))
                {
                    Directory.CreateDirectory(filePath);
                }

                // The temp name is unique only to the second, so two logs arriving in the same
                // second share one file and the later one overwrites it.
                string file = filePath + @"\ActivityLog" + DateTime.Now.ToString(@"yyyyMMdd-HHmmss") + "-Temp.txt";                 

                FileStream outputStream = new FileStream(file, FileMode.Create, FileAccess.ReadWrite);
                actualStream.WriteTo(outputStream);
                
                streamReader.Close();
                streamReader.Dispose();

                outputStream.Close();
                outputStream.Dispose();

                // The temp file is reopened so that the header and body are read from disk rather
                // than from the already consumed callback stream.
                StreamReader reader1 = File.OpenText(file);
                if (ReadActivityLogHeader(reader1))
                {
                    ActivityLog(reader1);
                }

                reader1.Close();
                reader1.Dispose();


                // A failed delete is logged separately, so a leftover temp file does not hide the
                // result of the processing above.
                try
                {
                    if (File.Exists(file))
                    {
                        File.Delete(file);
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "OnActivityLog", "Temp File Delete Action", ex.Message);
                }                
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "OnActivityLog", ex.Message);
            }
        }

        private async void ReadLogData()
        {   
            try
            {               
                string logData = "";
                int count = 0;
                DBConnectionString dbConn = new DBConnectionString();
                SharePointContext context = new SharePointContext(dbConn.GetConnectionString());

                using (context)
                {
                    // Looping All the lines in the text files
                    while (!_streamReader.EndOfStream)
                    {
                        logData = _streamReader.ReadLine();
                        // Blank lines and "#" header lines carry no error record and are skipped.
                        if (logData != "")
                        {
                            // Logdata not a headder comment data, it consists of Errors.
                            if (!logData.StartsWith("#"))
                            {
                                try
                                {
                                    // A data row is tab-separated in this order: start time, GUID,
                                    // job id, scope name, type, message. A row with fewer fields,
                                    // a bad GUID or a non-integer job id throws and is logged with
                                    // its text, and the rest of the file continues.
                                    string[] split = logData.Split(new char[] { '\t' });
                                    ErrorActivityLog errorActivityDatabase = new ErrorActivityLog();
                                    errorActivityDatabase.StartTime = split[0].ToString();
                                    errorActivityDatabase.Id = new Guid(split[1]);
                                    errorActivityDatabase.JobId = Convert.ToInt32(split[2].ToString());
                                    errorActivityDatabase.ScopeName = split[3].ToString();
                                    errorActivityDatabase.Type = split[4].ToString();
                                    errorActivityDatabase.ErrorMessage = split[5].ToString();                                    
                                    context.ErrorActivityLog.Add(errorActivityDatabase);
                                    count++;

                                    // Rows are saved in batches of 50 so the context does not hold
                                    // the whole log before writing. The save after the loop writes
                                    // the final partial batch.
                                    if (count == 50)
                                    {
                                        await context.SaveChangesAsync();
                                        count = 0;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallBack", "ReadLogData", logData, ex.Message);
                                }
                            }
                        }                        
                    }

                    await context.SaveChangesAsync();                    
                }                 
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ReadLogData", ex.Message);
            }
        }

        /// <summary>
        /// Reads the header lines of the activity log.
        /// </summary>
        /// <param name="reader">activity log reader</param>
        /// <returns>returns true if the header was read</returns>
        private bool ReadActivityLogHeader(StreamReader reader)
        {
            bool isHeaderRead = false;

            try
            {
                _streamReader = reader;
                string line = _streamReader.ReadLine();

                string siteUrl = "";
                bool isRootWeb = false;
                int jobId = 0;

                // The header is the run of lines starting with "#". The loop stops at the first
                // other line or right after the IsRootWeb line, so the reader is left at the first
                // data row. If the stream ends inside the header, ReadLine returns null, the call
                // on it throws, and the method returns false.
                while (line.StartsWith("#"))
                {
                    if (line.Contains("SiteUrl"))
                    {
                        // Each header line is split on single spaces and only the second token is
                        // taken, so a value that contains a space is cut at its first space.
                        string[] split = line.Split(new char[] { ' ' });
                        if (split.Length > 1)
                        {
                            siteUrl = split[1].Trim();
                        }
                    }
                    else if (line.Contains("JobId"))
                    {
                        string[] split = line.Split(new char[] { ' ' });
                        if (split.Length > 1)
                        {
                            // A JobId value that is not an integer throws here, so the header
                            // counts as unread and ActivityLog is never called for this stream.
                            jobId = Convert.ToInt32(split[1].Trim());
                        }
                    }
                    else if (line.Contains("IsRootWeb"))
                    {
                        string[] split = line.Split(new char[] { ' ' });
                        if (split.Length > 1)
                        {
                            isRootWeb = Convert.ToBoolean(split[1].Trim());
                        }
                        // IsRootWeb must be the last header line, because any header lines after
                        // it are left unread and are treated as data.
                        break;
                    }

                    line = _streamReader.ReadLine();
                }

                // The job id stored here is what ActivityLog later puts into the saved file name.
                _activityLogField = new ActivityLogField(siteUrl, isRootWeb, jobId);
                isHeaderRead = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CommonFunctions", "GetReportFields", ex.Message);
            }

            return isHeaderRead;
        }

        /// <summary>
        /// Processes the notification data.
        /// </summary>
        /// <param name="stream">Input stream</param>
        public void OnNotificationSend(Stream stream)
        {
            MemoryStream mainStream = new MemoryStream();

            try
            {
                if (stream.CanSeek)
                {
                    stream.Seek(0, SeekOrigin.Begin);
                }
                else
                {
                    // A stream that cannot seek is read fully as text and wrapped again as UTF-8
                    // bytes, which gives a seekable stream for the two reads that follow.
                    StreamReader readerStream = new StreamReader(stream);
                    string str = readerStream.ReadToEnd();
                    stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(str));
                }
                                
                // Position is reset after the copy so that mainStream holds the whole document and
                // the XPathDocument below also parses from the start.
                stream.Position = 0;
                stream.CopyTo(mainStream);                
                stream.Position = 0;

                XPathDocument document = new XPathDocument(stream);
                XPathNavigator navigator = document.CreateNavigator();
                string scopeName = navigator.SelectSingleNode("//Data/Scope").Value;

                // The returned task is not awaited, so this method can return, and its finally
                // block can run, before processing has finished. Errors inside that processing are
                // logged by DatabaseOperation.
                DatabaseOperation(document, mainStream);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "OnNotificationSend", ex.Message);
            }
            finally
            {
                // This disposes whichever stream is current, which is the UTF-8 copy made above
                // when the incoming stream could not seek.
                if (stream != null)
                {
                    stream.Dispose();
                }
            }
        }
        public async Task DatabaseOperation(XPathDocument document, Stream mainStream)
        {
            try
            {                
                XPathNavigator navigator = document.CreateNavigator();
                string scopeName = navigator.SelectSingleNode("//Data/Scope").Value;
                // A document with no JobId node is still routed, with job id 0.
                XPathNodeIterator nodeIterator = navigator.Select("//Data/JobId");
                int jobId=0;
                if (nodeIterator.Count > 0)
                {
                    // Convert.ToInt16 accepts only job ids up to 32767. A larger value throws,
                    // which is logged, and no processor runs.
                    jobId = Convert.ToInt16(navigator.SelectSingleNode("//Data/JobId").Value);
                }
                else
                {
                    jobId = 0;
                }

                await RunTask(scopeName, jobId, document, mainStream);                
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "DatabaseOperation", ex.Message);
            }
        }

#if OTHER_VERSION_PROCESSORS // handler of another product version's scopes (BuildInventory, AccessRules, ...); the agent's scopes go to RunTask
        public async Task runTask(string scope, int jobId, XPathDocument document, Stream mainStream)
        {
            var db = new SPExplorerEntities();
            switch (scope)
            {
                case "BuildInventory":
                    BuildInventoryProcessor buildObj = new BuildInventoryProcessor();
                    buildObj.StreamJobXPathDocument = document;
                    buildObj.StreamJobMainDocument = mainStream;

                    List<DataModels.Web> webList = new List<DataModels.Web>();
                    DataModels.Web web;
                    List<string> webUrlList = new List<string>();
                    List<Document> documentList = new List<Document>();
                    List<Folder> folderList = new List<Folder>();
                    List<DataModels.List> listList = new List<DataModels.List>();
                    List<ListItem> listItemList = new List<ListItem>();

                    try
                    {
                        if (mainStream != null)
                        {                            
                            // Leaving this block disposes mainStream, which
                            // BuildInventoryProcessor also holds.
                            using (mainStream)
                            {
                                web = new DataModels.Web();
                                web.JobId = jobId;
                                XPathNodeIterator webIterator = document.CreateNavigator().Select("//Data/Sites/Web");
                                
                                if (webIterator.Count > 0)
                                {
                                    while (webIterator.MoveNext())
                                    {
                                        ProcessCandidate TempProcessCandidate;

                                        // One ProcessCandidate is parsed and disposed per web
                                        // node, so memory is held for one web's XML at a time.
                                        using (TempProcessCandidate = new ProcessCandidate())
                                        {
                                            // CandidateId is set before each web so that the
                                            // run-log lines below are tagged with this job.
                                            Pelvera.Common.Logging.BaseLog.CandidateId = Convert.ToString(jobId);

                                            TempProcessCandidate.StreamWebDocument = webIterator.Current.OuterXml;                                            
                                            TempProcessCandidate.Parse();

                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Started PopulateWebDetails", Pelvera.Common.Logging.LogLevel.Information);
                                            buildObj.WebObj = PropertyPopluator.PopulateWebDetails(TempProcessCandidate.WebInfo);
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("End of PopulateWebDetails", Pelvera.Common.Logging.LogLevel.Information);

                                            // Web URLs are lower-cased so that the second Build
                                            // call receives them in one case.
                                            webUrlList.Add(buildObj.WebObj.Url.ToLower());
                                            buildObj.WebObj.JobId = jobId;
                                            
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Started PopulateListsDetails", Pelvera.Common.Logging.LogLevel.Information);
                                            buildObj.ListObj = PropertyPopluator.PopulateListsDetails(TempProcessCandidate.ListInfo, jobId);
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("End of PopulateListsDetails", Pelvera.Common.Logging.LogLevel.Information);

                                            listList.AddRange(buildObj.ListObj);

                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Started PopulateFoldersDetails", Pelvera.Common.Logging.LogLevel.Information);
                                            buildObj.FolderObj = PropertyPopluator.PopulateFoldersDetails(webIterator.Current.OuterXml, jobId);
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("End of PopulateFoldersDetails", Pelvera.Common.Logging.LogLevel.Information);

                                            folderList.AddRange(buildObj.FolderObj);

                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Started PopulateDItemsDetails", Pelvera.Common.Logging.LogLevel.Information);

                                            if (TempProcessCandidate.DItemInfo != null)
                                            {
                                                documentList.AddRange(PropertyPopluator.PopulateDItemsDetails(TempProcessCandidate.DItemInfo, jobId));
                                            }
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("End of PopulateDItemsDetails", Pelvera.Common.Logging.LogLevel.Information);

                                            #region UniquePermissions

                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Start of Unique Permission", Pelvera.Common.Logging.LogLevel.Information);
                                            if (TempProcessCandidate.UniquePermissionsSitesInfo != null)
                                            {
                                                foreach (DataModels.Web uniqueWeb in PropertyPopluator.PopulateUniqueWebDetails(TempProcessCandidate.UniquePermissionsSitesInfo, jobId))
                                                {
                                                    // Marking an entity Modified makes Entity Framework
                                                    // issue an UPDATE for all of its columns, rather
                                                    // than an INSERT, when this context is saved.
                                                    db.Entry(uniqueWeb).State = System.Data.Entity.EntityState.Modified;
                                                }
                                            }

                                            if (TempProcessCandidate.UniquePermissionsSubSitesInfo != null)
                                            {
                                                foreach (DataModels.Web subWeb in PropertyPopluator.PopulateUniqueWebDetails(TempProcessCandidate.UniquePermissionsSubSitesInfo, jobId))
                                                {
                                                    db.Entry(subWeb).State = System.Data.Entity.EntityState.Modified;
                                                }
                                            }

                                            if (TempProcessCandidate.UniquePermissionsListInfo != null)
                                            {
                                                foreach (DataModels.List uniqueList in PropertyPopluator.PopulateUniqueListDetails(TempProcessCandidate.UniquePermissionsListInfo, jobId))
                                                {
                                                    db.Entry(uniqueList).State = System.Data.Entity.EntityState.Modified;
                                                }
                                            }
                                            if (TempProcessCandidate.UniquePermissionsFolderInfo != null)
                                            {
                                                foreach (Folder uniqueFolder in PropertyPopluator.PopulateUniqueFolderDetails(TempProcessCandidate.UniquePermissionsFolderInfo, jobId))
                                                {
                                                    db.Entry(uniqueFolder).State = System.Data.Entity.EntityState.Modified;
                                                }
                                            }
                                            
                                            if (TempProcessCandidate.UniquePermissionsItemInfo != null)
                                            {
                                                listItemList.AddRange(PropertyPopluator.PopulateUniqueItemDetails(TempProcessCandidate.UniquePermissionsItemInfo, jobId));
                                            }
                                            if (TempProcessCandidate.UniquePermissionsDocInfo != null)
                                            {
                                                documentList.AddRange(PropertyPopluator.PopulateUniqueDocDetails(TempProcessCandidate.UniquePermissionsDocInfo, jobId));
                                            }
                                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("End of Unique Permission", Pelvera.Common.Logging.LogLevel.Information);

                                            #endregion UniquePermissions

                                            webList.Add(buildObj.WebObj);
                                        }
                                    }

                                    Build(webList, folderList, listList, listItemList, documentList, jobId);
                                    //order matters, build web list last, since it will be marked as completed.
                                    Build(webUrlList, jobId);
                                }
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        Pelvera.Common.Logging.BaseLog.WriteToRunLog("Build Inventory  Error : " + exp.Message, Pelvera.Common.Logging.LogLevel.Error);
                    }
                    finally
                    {
                        // The lists are cleared even after a failure so that the collected
                        // entities are released when this case ends.
                        webList.Clear();
                        webUrlList.Clear();
                        documentList.Clear();
                        folderList.Clear();
                        listList.Clear();
                        listItemList.Clear();
                    }
                    break;

                case "AccessRules":

                    ProcessCandidateAccess accessCandidate;
		    
                    using (accessCandidate = new ProcessCandidateAccess())
                    {                        
                        Pelvera.Common.Logging.BaseLog.CandidateId = Convert.ToString(jobId);

                        // The stream is rewound before parsing, although the parse reads the
                        // navigator text of the already loaded document.
                        mainStream.Position = 0;

                        using (mainStream)
                        {
                            accessCandidate.StreamAccessDocument = document.CreateNavigator().ToString();
                            accessCandidate.Parse();
                        }

                        AccessRulesProcessor accessRules = new AccessRulesProcessor();
                        accessRules.StreamJobXPathDocument = document;
                        accessRules.StreamJobMainDocument = mainStream;
                        accessRules.JobId = jobId;

                        await accessRules.PerformRuleChanges(accessCandidate.WebInfo, accessCandidate.ListInfo, accessCandidate.RootWebInfo, accessCandidate.RootListInfo, jobId);
                        // The parsed sets are cleared once the rule changes finish, so they are
                        // released even before the candidate is disposed.
                        accessCandidate.WebInfo = null;
                        accessCandidate.ListInfo = null;
                        accessCandidate.RootWebInfo = null;
                        accessCandidate.RootListInfo = null;
                    }                    
                    break;

                //Undoing Previous rule changes
                case "UndoRuleChangesAccessRules":                    

                    ProcessCandidateAccess undoCandidate;

                    using (undoCandidate = new ProcessCandidateAccess())
                    {
                        Pelvera.Common.Logging.BaseLog.CandidateId = Convert.ToString(jobId);

                        mainStream.Position = 0;

                        using (mainStream)
                        {
                            undoCandidate.StreamAccessDocument = document.CreateNavigator().ToString();
                            undoCandidate.Parse();
                        }

                        AccessRulesProcessor accessRules = new AccessRulesProcessor();
                        accessRules.StreamJobXPathDocument = document;
                        accessRules.StreamJobMainDocument = mainStream;
                        accessRules.JobId = jobId;
                        await accessRules.UndoRuleChanges(undoCandidate.WebInfo, undoCandidate.ListInfo, undoCandidate.RootWebInfo, undoCandidate.RootListInfo, jobId);
                        undoCandidate.WebInfo = null;
                        undoCandidate.ListInfo = null;                        
                        undoCandidate.RootWebInfo = null;
                        undoCandidate.RootListInfo = null;
                    }
                    break;
               
                case "ViewAlerts":
                    try
                    {
                        ViewAlertsProcessor viewAlerts = new ViewAlertsProcessor();
                        viewAlerts.StreamJobXPathDocument = document;
                        viewAlerts.StreamJobMainDocument = mainStream;
                        await viewAlerts.AddAlerts();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ViewAlerts", ex.Message);
                    }
                    break;

                case "ExportDocuments":
                    try
                    {
                        var driveDbInstance = new SPExplorerEntities();
                        // Single requires exactly one Job row with this uniqueId. Otherwise it
                        // throws, and the export is logged as failed before any work starts.
                        DataModels.Job ctx = (from m in driveDbInstance.Job where m.uniqueId == jobId select m).Single();
                        // The status count and result are cleared before the export starts, so
                        // progress from an earlier run of the same job does not carry over.
                        ctx.statusCount = 0;
                        ctx.TaskResult = "";
                        await driveDbInstance.SaveChangesAsync();
                                                
                        exportMigrationDocuments migrateDocs = new exportMigrationDocuments(jobId);
                        migrateDocs.processQuery();
                        migrateDocs.processCompleteQuery();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ExportDocuments", ex.Message);
                    }
                    break;
                
                case "ImportDocuments":
                    try
                    {
                        importProcessMigrationDocuments obj = new importProcessMigrationDocuments(jobId);
                        obj.processQuery();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ImportDocuments", ex.Message);
                    }
                    break;

                case "ExportArchiveDocuments":
                    try
                    {
                        var driveDbInstance = new SPExplorerEntities();
                        DataModels.Job ctx = (from m in driveDbInstance.Job where m.uniqueId == jobId select m).Single();
                        ctx.statusCount = 0;
                        ctx.TaskResult = "";
                        await driveDbInstance.SaveChangesAsync();
                        
                        exportArchiveDocuments archive = new exportArchiveDocuments(jobId);
                        archive.processQuery();
                        archive.processCompleteQuery();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ExportArchiveDocuments", ex.Message);
                    }
                    break;

                case "ImportArchiveDocuments":
                    try
                    {
                        var driveDbInstance = new SPExplorerEntities();
                        DataModels.Job ctx = (from m in driveDbInstance.Job where m.uniqueId == jobId select m).Single();
                        ctx.statusCount = 0;
                        ctx.TaskResult = "";
                        await driveDbInstance.SaveChangesAsync();

                        importprocessMergeDocuments import = new importprocessMergeDocuments(jobId);
                        import.processQuery();
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ImportArchiveDocuments", ex.Message);
                    }
                    break;

                case "ReportMaker":
                    try
                    {                        
                        AddNotificationStatus();
                                               
                        // The candidate reads its data from mainStream, which the dispatcher has
                        // already copied from the start.
                        ProcessCandidateReportMaker reportMakerCandidate = new ProcessCandidateReportMaker(mainStream);
                        
                        // Process Inactive Users Report
                        if (Convert.ToBoolean(XmlParseUtility.GetParameterValue("GenC2Util", "UserStatistics")) == true)
                        {
                            ReportMakerProcessor reportCandidateMaker = new ReportMakerProcessor();
                            reportCandidateMaker.StreamJobXPathDocument = document;

                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Processing reports started", Pelvera.Common.Logging.LogLevel.Information);
                            ProcessReport InactiveUsers_Property = await reportCandidateMaker.processInactiveUsers(reportMakerCandidate.InactiveUsersInfo, jobId);
                            ProcessReport InactiveUsers_Table = await reportCandidateMaker.processInactiveUserTable(reportMakerCandidate.InactiveUsersInfo, jobId);
                            Pelvera.Common.Logging.BaseLog.WriteToRunLog("Processing reports completed", Pelvera.Common.Logging.LogLevel.Information);
                            // Deserialize Task Settings
                            TaskSettings settings = TaskSettings.CreateInstance("Site Inactive User Details", "");                   
                           
                            #region ReportGeneration

                            string reportFilePath = "";

                            if (settings.ReportInfo.ExportAsHTML == true)
                            {
                                Pelvera.Common.Logging.BaseLog.CandidateId = Convert.ToString(jobId);
                                Pelvera.Common.Logging.BaseLog.WriteToRunLog("Writing Report to HTML file", Pelvera.Common.Logging.LogLevel.Information);
                                // The assignment inside the expression also stores the new GUID as
                                // the report's FileName. For example, Name "Inactive" gives
                                // "Inactive - <guid>".
                                string htmlFileName = settings.ReportInfo.Name + " - " + (settings.ReportInfo.FileName = Guid.NewGuid().ToString());
                                // This uses the backing field, which holds a path only after
                                // CommonAppDataPath has been read at least once in this process.
                                reportFilePath = settings.ReportInfo.FilePath = _commonAppDataPath + @"\" + htmlFileName + ".html";
                                
                                // Report scope 3 selects the directory-user layout, and every
                                // other scope uses the standard layout.
                                if (settings.ReportInfo.reportScope == 3)
                                    BuildHTMLReport.OutPutReport_ADUser(InactiveUsers_Property, InactiveUsers_Table, settings);
                                else
                                    BuildHTMLReport.OutPutReport(InactiveUsers_Property, InactiveUsers_Table, settings);

                            }

                            #endregion ReportGeneration
                        }      
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ReportMaker", ex.Message);
                    }
                    break;

                case "BuildPermissionInventory":
                    try
                    {
                        new PermissionInventoryProcessor().Build(document);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "BuildPermissionInventory", ex.Message);
                    }
                    break;

                case "BuildUserInventory":
                    try
                    {
                        new UserInventoryProcessor().Build(document);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "BuildUserInventory", ex.Message);
                    }
                    break;

                case "BuildCrossSiteSecurityInventory":
                    try
                    {
                        new CrossSiteSecurityProcessor().Build(document);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "BuildCrossSiteSecurityInventory", ex.Message);
                    }
                    break;

                case "ExportPropertyHistory":
                    try
                    {
                        AddNotificationStatus();

                        await new CSVReport().GenerateExportPropertyHistoryReport(document);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "ExportPropertyHistory", ex.Message);
                    }
                    break;

                case "UploadDirectory":
                    try
                    {
                        Boolean result;
                        UploadProcessor input = new UploadProcessor();
                        input.document = "";
                        // The upload works from the job id alone, because the document field is
                        // set to an empty string.
                        result = input.UploadDirectory(jobId);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "UploadDirectory", ex.Message);
                    }
                    break;


                case "LargeListsReport":
                    try
                    {

                        DaySpecificWebMigration webMigration = new DaySpecificWebMigration();
                        webMigration.StreamJobMainDocument = mainStream;
                        // The job row is reset and the migration runs only when parse succeeds.
                        // The stored procedure below runs in either case.
                        if (webMigration.parse(jobId))
                        {
                            // Single throws when no job row, or more than one, has this id. The
                            // error is caught and logged, and the report procedure is still tried.
                            DataModels.Job ctx = (from m in db.Job where m.uniqueId == jobId select m).Single();
                            ctx.statusCount = 0;
                            ctx.TaskResult = "";
                            await db.SaveChangesAsync();

                            webMigration.Migrate();
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallBack", "LargeListsReport", document.CreateNavigator().ToString(), ex.Message);
                    }

                    try
                    {
                        String scopeName = document.CreateNavigator().SelectSingleNode(SPURConstants.SCOPE_XPATH).Value;
                        String jobID = Convert.ToInt32(document.CreateNavigator().SelectSingleNode(SPURConstants.JOBID_XPATH).Value).ToString();
                        // The scope name is joined into the procedure name only when it is made of
                        // letters, digits and underscores, and the job id has already gone through
                        // an integer conversion. For example, a scope "LargeListsReport" with job
                        // 12 runs "exec SP_Report_LargeListsReport @job_id = 12".
                        if (scopeName.All(c => char.IsLetterOrDigit(c) || c == '_'))
                        {
                            await db.execq(@"exec SP_Report_" + scopeName + " @job_id = " + jobID);
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "LargeListsReport", document.CreateNavigator().ToString(), ex.Message);
                    }
                    break;


                // An unknown scope is only logged, and nothing is stored.
                default:
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadcastServiceCallback", "OnNotificationSend", ("***Invalid processor " + scope));
                    break;
            }
        }
#endif
        
        /// <summary>
        /// Adding Notification status to the database.
        /// </summary>
        public void AddNotificationStatus()
        {
        }

        public string GetReportType(string TaskType)
        {
            string taskString = "";

            // Each known task code maps to a report category name. Any other code, or null,
            // returns an empty string.
            if (TaskType == "T111")
            {
                taskString = "Inventory Reports";
            }
            else if (TaskType == "T110")
            {
                taskString = "Configuration Reports";
            }
            else if (TaskType == "T109")
            {
                taskString = "Policy Reports";
            }
            else if (TaskType == "T108")
            {
                taskString = "Usage Reports";
            }
            else if (TaskType == "T107")
            {
                taskString = "Security Reports";
            }
            else if (TaskType == "T106")
            {
                taskString = "Audit and Compliance";
            }
            else if (TaskType == "T301")
            {
                taskString = "Live Compare";
            }

            return taskString;
        }

        private void GetLastVisitedDate(int userCount, string ReportName,string userName,string password)
        {
            try
            {                
                /***************************  Create Temp Table  *******************************/                                               
                CreateTempVisitedTable(userCount, ReportName);                
                // The first argument is received as jobId, so the same number names the temp table
                // and identifies the job.
                GetUpdatedVisitedDate(userCount, ReportName, userName, password);

                // For "Inactive Users" the URL pass and the drop are skipped, so that run's
                // VisitedDateTable stays in the database.
                if (ReportName != "Inactive Users")
                {
                    /***************************  Get URL's of Specific Report *********************/
                    ProcessVisitedUrls(userCount, ReportName);
                    RemoveTempTable(userCount);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "GetVisitedDateForStaleDocument ", ex.Message);
            }
        }

        private void RemoveTempTable(int userCount)
        {
            try
            {
                DBConnectionString dbConn = new DBConnectionString();
                // Any failure while dropping the table, including a table that does not exist, is
                // ignored.
                string connectionString = dbConn.GetConnectionString();
                SqlConnection connection = new SqlConnection(connectionString);               
                connection.Open();
                /***************************  Remove Temp Table  *******************************/
                string dropCommandText = "drop table VisitedDateTable" + userCount;
                SqlCommand sqlCommand = new SqlCommand(dropCommandText, connection); 
                sqlCommand.ExecuteNonQuery();
            }
            catch (Exception)
            {
            }
        }

        private void GetUpdatedVisitedDate(int jobId, string ReportName, string userName, string password)
        {
            try
            {
                // The settings file named by the report is deserialized again, so values saved to
                // that file since CreateInstance are the ones used.
                TaskSettings taskSettings = TaskSettings.CreateInstance(ReportName, "");
                string settingsFile = taskSettings.TaskSettingsFile;
                TaskSettings settings = XmlSerializationManager<TaskSettings>.Deserialize(settingsFile);

                string reportURL = settings.ReportInfo.reportURL;
                string dateRange = settings.ReportInfo.ReportdateRange;
                // Convert.ToInt16 limits the number of report days to 32767. A larger value
                // throws, and the exception is swallowed.
                int days = Convert.ToInt16(settings.ReportInfo.reportDays);
                int scope = settings.ReportInfo.reportScope;
                DateTime startDate = Convert.ToDateTime(settings.ReportInfo.reportStartDate);
                DateTime endDate = Convert.ToDateTime(settings.ReportInfo.reportEndDate);
                long repUserId = settings.ReportInfo.reportuserId;
                string adscope = settings.ReportInfo.reportADScope;

                ReportProperties property = new ReportProperties(ReportName, reportURL, repUserId, settings.ReportInfo.reportUserName);
                property.Url = reportURL;
                property.DateRange = dateRange;
                property.Days = days;
                property.Name = ReportName;
                property.Scope = scope;
                property.UserId = Convert.ToInt64(repUserId);
                property.StartDate = startDate;
                property.EndDate = endDate;
                property.reportADScope = adscope;
                property.reportADUsers = settings.ReportInfo.reportADUserNames;
                property.ADServerName = settings.ReportInfo.ADServerName;
                property.ListTemplates = settings.ReportInfo.ListTemplates;
                property.isLastVisitedDateNeeded = settings.ReportInfo.IsLastVisitedDateNeeded;

                // A callback built without a TaskRunnerCore has no CommonFunctions, so one is made
                // here from the static core, which may still be null.
                if (common == null)
                {
                    common = new CommonFunctions(_runnerCore);                   
                }
                common.GetLastVisitedFromIISLog(property, jobId, userName, password);
            }
            catch (Exception)
            {
            }
        }

        private void CreateTempVisitedTable(int userCount, string ReportName)
        {
            try
            {   
                DBConnectionString dbConn = new DBConnectionString();
                string connectionString = dbConn.GetConnectionString();
                SqlConnection connection = new SqlConnection(connectionString);
                connection.Open();
                /***************************  Create Temp Table  *******************************/
                string tableCommand = "Create Table VisitedDateTable" + userCount + " ([url] nVarchar(max))";
                SqlCommand tablecommand = new SqlCommand(tableCommand, connection);                
                tablecommand.ExecuteNonQuery();
                /**********************  Insert URLS to temp table ******************************/
                if (ReportName == "Stale Documents")
                {
                    // userCount serves as the jobId filter here, so the temp table holds the URLs
                    // of that job's report rows only.
                    tablecommand = new SqlCommand("Insert into VisitedDateTable" + userCount + " select [Item_URL] from ReportStaleDocuments where jobId = " + userCount, connection);
                    tablecommand.ExecuteNonQuery();
                }
                else if (ReportName == "Stale Sites")
                {
                    tablecommand = new SqlCommand("Insert into VisitedDateTable" + userCount + " select [Web_URL] from ReportStaleSites where jobId = " + userCount + " ", connection);
                    tablecommand.ExecuteNonQuery();
                }
                else if (ReportName == "Stale Lists")
                {
                    tablecommand = new SqlCommand("Insert into VisitedDateTable" + userCount + " select [List_URL] from ReportStaleLists where jobId=" + userCount, connection);
                    tablecommand.ExecuteNonQuery();
                }
                else if (ReportName == "Inactive Users")
                {
                    tablecommand = new SqlCommand("Insert into VisitedDateTable" + userCount + " select [Login_Name] from ReportInactiveUsers where jobId= " + userCount, connection);
                    tablecommand.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("DatabaseOperation", "GetVisitedDateForStaleDocument ", e.Message);
            }
        }

        /// <summary>
        /// Updates the last visited date for each URL of the temp table.
        /// </summary>
        /// <param name="userCount"></param>
        private void ProcessVisitedUrls(int userCount, string ReportName)
        {
            try
            {
                DBConnectionString dbConn = new DBConnectionString();
                string connectionString = dbConn.GetConnectionString();
                SqlConnection connection = new SqlConnection(connectionString);
                connection.Open();
                string selectCommandText = "Select [Url] from VisitedDateTable" + userCount;
                SqlCommand sqlCommand = new SqlCommand(selectCommandText, connection);
                SqlDataReader reader = sqlCommand.ExecuteReader();

                // Each URL opens its own connection in FetchLastVisitedDate while this reader
                // stays open on another connection.
                while (reader.Read())
                {
                    FetchLastVisitedDate(userCount, reader.GetString(0), ReportName);
                }
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// To Get Or Update Last Visited Dates in *Database* 
        /// </summary>
        /// <param name="userCount"></param>
        private void FetchLastVisitedDate(int userCount, string visitedUrls, string ReportName)
        {
            try
            {
                DateTime lastVisitedDate = DateTime.MinValue;
                string lastVisitedBy = "";

                if (visitedUrls.Contains("'"))
                {
                    // Single quotes are doubled so that the URL can sit inside the quoted SQL
                    // literals below.
                    visitedUrls = visitedUrls.Replace("'", "''");
                }

                DBConnectionString dbConn = new DBConnectionString();
                string connectionString = dbConn.GetConnectionString();
                SqlConnection connection = new SqlConnection(connectionString);
                connection.Open();

                if (ReportName == "Stale Documents")
                {
                    // The leading '%' matches every row whose URL ends with this value, not only
                    // an exact match.
                    SqlCommand selectCommand = new SqlCommand("Select [Last_Modified_Date] from ReportStaleDocuments where [Item_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    SqlDataReader reader = selectCommand.ExecuteReader();
                    // When several rows match, the last row read wins. When none match, the date
                    // stays DateTime.MinValue and is written as "0001-01-01 00:00:00".
                    while (reader.Read())
                    {
                        lastVisitedDate = reader.GetSqlDateTime(0).Value;
                    }

                    selectCommand = new SqlCommand("Select [Modified_By] from ReportStaleDocuments where [Item_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    reader = selectCommand.ExecuteReader();
                    while (reader.Read())
                    {
                        lastVisitedBy = reader.GetString(0);
                    }

                    string visitedDate = lastVisitedDate.ToString("yyyy-MM-dd HH:mm:ss");
                    SqlCommand updateCommand = new SqlCommand("Update ReportStaleDocuments SET [LastVisitedDate] ='" + visitedDate + "' Where [Item_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    updateCommand.ExecuteNonQuery();
                    updateCommand = new SqlCommand("Update ReportStaleDocuments SET [LastVisitedBy] = @lastVisitedBy Where [Item_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    // The user name is passed as a parameter, while the date and URL are joined
                    // into the SQL text.
                    updateCommand.Parameters.AddWithValue("@lastVisitedBy", lastVisitedBy);
                    updateCommand.ExecuteNonQuery();
                }
                else if (ReportName == "Stale Lists")
                {
                    // This branch has no jobId filter, so it reads and updates matching rows from
                    // every job.
                    SqlCommand selectCommand = new SqlCommand("Select [Last_Modified_Date] from ReportStaleLists where [List_URL] Like '%" + visitedUrls + "'", connection);
                    SqlDataReader reader = selectCommand.ExecuteReader();
                    while (reader.Read())
                    {
                        lastVisitedDate = reader.GetSqlDateTime(0).Value;
                    }

                    string visitedDate = lastVisitedDate.ToString("yyyy-MM-dd HH:mm:ss");
                    SqlCommand updateCommand = new SqlCommand("Update ReportStaleLists SET [LastVisitedDate] ='" + visitedDate + "' Where [List_URL] Like '%" + visitedUrls + "'", connection);
                    updateCommand.ExecuteNonQuery();
                }
                else if (ReportName == "Stale Sites")
                {
                    SqlCommand selectCommand = new SqlCommand("Select [Last_Modified_Date] from ReportStaleSites where [Web_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    SqlDataReader reader = selectCommand.ExecuteReader();
                    while (reader.Read())
                    {
                        lastVisitedDate = reader.GetSqlDateTime(0).Value;
                    }

                    string visitedDate = lastVisitedDate.ToString("yyyy-MM-dd HH:mm:ss");
                    SqlCommand updateCommand = new SqlCommand("Update ReportStaleSites SET [LastVisitedDate] ='" + visitedDate + "' Where [Web_URL] Like '%" + visitedUrls + "' and jobId=" + userCount, connection);
                    updateCommand.ExecuteNonQuery();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Writes the activity log data to the activity log folder.
        /// </summary>
        /// <param name="reader">activity log reader</param>
        public void ActivityLog(StreamReader reader)
        {
            try
            {
                string activityLogDataString = String.Empty;
                activityLogDataString = reader.ReadToEnd();
                // As in OnActivityLog, non-ASCII characters become '?' in the saved file.
                byte[] data = System.Text.Encoding.ASCII.GetBytes(activityLogDataString);

                MemoryStream actualStream = new MemoryStream(data);

                string filePath = TaskManagerBase.CommonUserDataPath + @"\ActivityLog";
                if (!Directory.Exists(filePath))
                {
                    Directory.CreateDirectory(filePath);
                }

                // The job id from the header is added to the name, so logs for different jobs
                // saved in the same second do not collide.
                string file = filePath + @"\ActivityLog" + DateTime.Now.ToString(@"yyyyMMdd-HHmmss") + "-" + _activityLogField._jobId + ".txt";

                FileStream outputStream = new FileStream(file, FileMode.Create, FileAccess.Write);
                actualStream.WriteTo(outputStream);
                outputStream.Close();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("BroadCastServiceCallback", "ActivityLog ", ex.Message);
            }
        }

        public void Dispose()
        {
            // Only the reader taken over by ReadActivityLogHeader is owned here. The static
            // collaborators are not disposed.
            if (_streamReader != null)
            {
                _streamReader.Dispose();
            }

            // There is no finalizer, so this call only affects derived types that add one.
            GC.SuppressFinalize(this);
        }
    }
}
