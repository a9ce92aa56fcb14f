/*
 * Keeps a task's run history as rows of an in-memory DataTable backed by XML files under
 * TaskManagerBase.TaskHistoryFolderPath. The table is built on first access of TaskHistorySet or
 * TaskHistoryTable. When a file path was given, that one file is read. Without one, every
 * TaskHistory.xml found in the task's subfolders is merged into the table. The Read and
 * GetHistoryPath methods query that table and return the value from the last matching row,
 * SaveHistory writes the set back to the given path, and UnlockTaskHistory rewrites each subfolder
 * file with its Unlock flag set.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Data;
using System.IO;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Holds one task's name and type plus its lazily loaded history table; the DataSet and
    /// DataTable are kept out of XML serialization, so only the name, type and inventory time are
    /// written.
    /// </summary>
    [Serializable]
    [XmlType("TaskHistoryBase")]
    public class TaskHistoryBase : IDisposable
    {
        #region Variable

        private string _strTaskType;
        private string _strTaskName;
        /// <summary>
        /// Null or empty makes PrepareTaskHistory merge the per-subfolder files; otherwise it is
        /// the single file that is read and also the file SaveHistory writes.
        /// </summary>
        private string _strTaskHistoryFilePath;
        /// <summary>
        /// The set and table stay null until first access; if either is null, the properties
        /// rebuild both from disk.
        /// </summary>
        private DataSet _dataSetTaskHistory;
        private DataTable _dataTableTaskHistory;
        /// <summary>
        /// Set only when reading the single history file throws; SaveHistory checks it and returns
        /// without writing, so a file that could not be read is not replaced by an incomplete
        /// table.
        /// </summary>
        private bool _historyLoadFailed;
        public DateTime _inventoryTime;
        #endregion


        #region Properties
        [XmlAttribute]
        public string TaskType
        {
            get { return _strTaskType; }
            set { _strTaskType = value; }
        }
        [XmlAttribute]
        public string TaskName
        {
            get { return _strTaskName; }
            set { _strTaskName = value; }
        }
        /// <summary>
        /// Has no XmlAttribute, so XmlSerializer writes it as a child element rather than an
        /// attribute.
        /// </summary>
        public DateTime InventoryTime
        {
            get { return _inventoryTime; }
            set { _inventoryTime = value; }
        }
        /// <summary>
        /// Reading this property loads the history from disk on first use, so even a plain get can
        /// touch the file system.
        /// </summary>
        [XmlIgnore]
        public DataSet TaskHistorySet
        {
            get
            {
                //Prepares task history collection only when required.
                if (_dataSetTaskHistory == null || _dataTableTaskHistory == null)
                {
                    PrepareTaskHistory();
                }
                return _dataSetTaskHistory;
            }

        }
        [XmlIgnore]
        public DataTable TaskHistoryTable
        {
            get
            {
                //Return data table only when needed.
                if (_dataSetTaskHistory == null || _dataTableTaskHistory == null)
                {
                    PrepareTaskHistory();
                }
                return _dataTableTaskHistory;
            }
            // Only the table field is replaced; if the set is already non-null, later gets return
            // this table without reloading, while assigning null forces a reload on the next get.
            set
            {
                _dataTableTaskHistory = value;

            }
        }

        #endregion

        #region Construtor/Destructor

        /// <summary>
        /// Leaves the path null, so the history is assembled by merging the TaskHistory.xml files
        /// in the task's subfolders.
        /// </summary>
        public TaskHistoryBase(string taskName,string taskType)
        {
            _strTaskName = taskName;
            _strTaskType = taskType;
            _strTaskHistoryFilePath = null;
        }

        /// <summary>
        /// With a path, the history is read from and saved to that one file.
        /// </summary>
        public TaskHistoryBase(string taskName, string taskType, string taskHistoryFilePath)
        {
            _strTaskName = taskName;
            _strTaskType = taskType;
            _strTaskHistoryFilePath = taskHistoryFilePath;

        }
        #endregion

        #region Methods
        /// <summary>
        /// Retrieves the Task history file path for specified task name.
        /// </summary>
        /// <param name="taskName">Task name for which the history file path has to be determined.</param>
        /// <returns>Task history file path.</returns>
        public static string GetTaskHistoryFile(string taskName)
        {
            // The suffix is appended to the combined path without a separator: for folder "C:\H"
            // and task "Backup" the result is "C:\H\BackupTaskHistory.XML".
            return Path.Combine(TaskManagerBase.TaskHistoryFolderPath, taskName) + "TaskHistory.XML";
        }



        /// <summary>
        /// Returns the end time of the last recorded run of the task.
        /// </summary>
        public DateTime ReadDate(string taskName, string TaskType)
        {
            //Query 
            var taskRecord = from row in TaskHistoryTable.AsEnumerable()
                             where row.Field<string>("TaskName") == taskName
                             select row.Field<DateTime>("EndTime");
            // MinValue is what callers get when no row has this task name; rows are matched on
            // TaskName only, and the loop keeps overwriting, so the result is the EndTime of the
            // last match in table order. A matching row with an empty EndTime makes
            // Field<DateTime> throw, and nothing here catches it.
            DateTime time = DateTime.MinValue;
            foreach (DateTime end in taskRecord)
            {
                time = end;
            }
            return time;
        }

        public string GetHistoryPath(string taskName, string taskType)
        {
            String path = "";
            // Matches on both name and type and keeps the ActivityLogPath of the last matching
            // row; the result is an empty string when nothing matches or the query throws (the
            // exception is logged), and null when the last match has no path.
            try
            {
                TaskHistoryTable.DefaultView.Sort = "[StartTime] DESC";
                var taskRecord = from row in TaskHistoryTable.AsEnumerable()
                                 where row.Field<string>("TaskName") == taskName
                                  && row.Field<string>("TaskType") == taskType
                                 select row.Field<string>("ActivityLogPath");
                foreach (string filePath in taskRecord)
                {
                    path = filePath;
                   
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "GetHistoryPath",
                        "Path", ex.Message);
            }
            return path;
        }

        public string GetHistoryPath(string taskName, string taskType,string jobId)
        {
            // Same as the two-argument overload, with JobId as an extra filter, so a row is picked
            // only if all three values are equal.
            String path = "";
            try
            {
                TaskHistoryTable.DefaultView.Sort = "[StartTime] DESC";
                var taskRecord = from row in TaskHistoryTable.AsEnumerable()
                                 where row.Field<string>("TaskName") == taskName
                                  && row.Field<string>("TaskType") == taskType
                                  && row.Field<string>("JobId") == jobId
                                 select row.Field<string>("ActivityLogPath");
                foreach (string filePath in taskRecord)
                {
                    path = filePath;

                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "GetHistoryPath",
                        ex.Message);
            }
            return path;
        }

        /// <summary>
        /// Returns the start time of the last recorded run of the task.
        /// </summary>
        public DateTime ReadLastRunTime(string taskName, string TaskType)
        {
            //Query 
            var taskRecord = from row in TaskHistoryTable.AsEnumerable()
                             where row.Field<string>("TaskName") == taskName
                             select row.Field<DateTime>("StartTime");
            // Same pattern as ReadDate but over StartTime: MinValue when no row has this name,
            // otherwise the StartTime of the last matching row in table order.
            DateTime time = DateTime.MinValue;
            foreach (DateTime start in taskRecord)
            {
                time = start;
            }
            return time;
        }
        //Read remarks.
        public string ReadRemarks(string taskName, string TaskType)
        {
            //Query 
            var taskRecord = from row in TaskHistoryTable.AsEnumerable()
                             where row.Field<string>("TaskName") == taskName
                             select row.Field<string>("Remarks");

            // Returns "" when no row matches, and null when the last matching row has no Remarks,
            // because Field<string> maps a missing value to null.
            string remarks = "";
            foreach (string remark in taskRecord)
            {
                remarks = remark;
            }
            return remarks;


        }

        /// <summary>
        /// Prepares task history data structure.
        /// </summary>
        private void PrepareTaskHistory()
        {

            //Create a dataset with having a datatable for task history file.
            _historyLoadFailed = false;
            // Resets the failure flag and replaces any existing set and table, so rows held in
            // memory from an earlier load are dropped.
            _dataSetTaskHistory = new DataSet("TaskHistory");
            _dataTableTaskHistory = new DataTable("TaskHistory");
            _dataTableTaskHistory.Columns.Add(new DataColumn("TaskName", typeof(System.String), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("TaskType", typeof(System.String), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("StartTime", typeof(System.DateTime), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("EndTime", typeof(System.DateTime), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("Remarks", typeof(System.String), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("SourceDomainUserName", typeof(System.String), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("Unlock", typeof(System.Boolean), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("Unread", typeof(System.Boolean), "", MappingType.Attribute));

            _dataTableTaskHistory.Columns.Add(new DataColumn("JobId", typeof(System.String), "", MappingType.Attribute));
            _dataTableTaskHistory.Columns.Add(new DataColumn("ActivityLogPath", typeof(System.String), "", MappingType.Attribute));
            // TaskName plus StartTime is the key: loading a row with an existing key updates that
            // row rather than adding a second one, and reading a file that repeats a key raises a
            // constraint error.
            _dataTableTaskHistory.PrimaryKey = new DataColumn[] { _dataTableTaskHistory.Columns["TaskName"], _dataTableTaskHistory.Columns["StartTime"] };
            _dataSetTaskHistory.Tables.Add(_dataTableTaskHistory);

            // No explicit file: build the history by merging the files found in the task's
            // subfolders.
            if (string.IsNullOrEmpty(_strTaskHistoryFilePath))
            {
                try
                {
                    //Create a read only dataset with having a datatable for task history file.

                    DataSet lDataSetAllTaskHistory = new DataSet("TaskHistory");
                    // The staging table has the same columns but no key, so ReadXml only appends
                    // the file's rows without checking for duplicates.
                    DataTable lDataTableAllTaskHistory = new DataTable("TaskHistory");
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("TaskName", typeof(System.String), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("TaskType", typeof(System.String), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("StartTime", typeof(System.DateTime), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("EndTime", typeof(System.DateTime), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("Remarks", typeof(System.String), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("SourceDomainUserName", typeof(System.String), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("Unlock", typeof(System.Boolean), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("Unread", typeof(System.Boolean), "", MappingType.Attribute));

                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("JobId", typeof(System.String), "", MappingType.Attribute));
                    lDataTableAllTaskHistory.Columns.Add(new DataColumn("ActivityLogPath", typeof(System.String), "", MappingType.Attribute));

                    lDataSetAllTaskHistory.Tables.Add(lDataTableAllTaskHistory);

                    //Get the base folder path for task history for current task.
                    string strBaseFolderPath = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, _strTaskName);

                    //Get all the TaskHistory file from the Sub directories of Base folder path.
                    if (System.IO.Directory.Exists(strBaseFolderPath))
                    {
                        // Each subfolder's file is read inside its own try, so a file that fails
                        // to load is logged and the loop goes on to the next subfolder.
                        foreach (string subDirectory in System.IO.Directory.GetDirectories(strBaseFolderPath))
                        {
                            string subDirectoryPath = System.IO.Path.Combine(subDirectory, "TaskHistory.xml");
                            try
                            {
                                if (File.Exists(subDirectoryPath))
                                {
                                    if (File.Exists(subDirectoryPath))
                                        lDataTableAllTaskHistory.ReadXml(subDirectoryPath);
                                    if (lDataTableAllTaskHistory != null)
                                    {
                                        // The data reader streams the staging rows into the main
                                        // table; OverwriteChanges replaces rows whose key already
                                        // exists, and AcceptChanges then marks every row as
                                        // unchanged.
                                        using (var dr = lDataTableAllTaskHistory.CreateDataReader())
                                        {
                                            if (dr != null)
                                                _dataTableTaskHistory.Load(dr, LoadOption.OverwriteChanges);
                                            _dataTableTaskHistory.AcceptChanges();
                                        }
                                        lDataTableAllTaskHistory.Dispose();
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                                    "PrepareTaskHistory",
                                    ex.Message, subDirectoryPath);
                                continue;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "PrepareTaskHistory",ex.Message);
                }
            }
            else
            {

                // A missing file leaves the table empty without an error; only an exception thrown
                // while reading the file sets the failure flag.
                try
                {
                    //Check if the file exists.
                    if (File.Exists(_strTaskHistoryFilePath))
                        _dataTableTaskHistory.ReadXml(_strTaskHistoryFilePath);
                }
                catch (Exception ex)
                {
                    _historyLoadFailed = true;
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "PrepareTaskHistory",
                        "Load existing file", ex.Message);
                }
            }
        }

        /// <summary>
        /// Save History
        /// </summary>
        public void SaveHistory()
        {
            // With no set loaded yet there is nothing to write, so the else branch only builds the
            // table and saves nothing.
            if (_dataSetTaskHistory != null)
            {
                if (_historyLoadFailed)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "SaveHistory",
                        "Existing history file was not loaded; it is left unchanged.");
                    return;
                }
                // Marks all rows as unchanged so that the written XML contains plain current
                // values.
                _dataSetTaskHistory.AcceptChanges();

                // The folder created is the task-named folder under the history root, while the
                // file itself is written to _strTaskHistoryFilePath.
                if (!Directory.Exists(Path.Combine(TaskManagerBase.TaskHistoryFolderPath, _strTaskName)))
                {
                    Directory.CreateDirectory(Path.Combine(TaskManagerBase.TaskHistoryFolderPath, _strTaskName));
                }

                XmlTextWriter writer = null;
                try
                {
                    // Encoding.Unicode writes UTF-16; the whole set replaces the file's contents,
                    // and any error is logged rather than rethrown.
                    writer = new XmlTextWriter(_strTaskHistoryFilePath, System.Text.Encoding.Unicode);
                    _dataSetTaskHistory.WriteXml(writer);
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "SaveHistory",
                        ex.Message);
                }
                finally
                {
                    // Flushing and closing in finally releases the file handle even when WriteXml
                    // has thrown.
                    if (writer != null)
                    {
                        writer.Flush();
                        writer.Close();
                        writer = null;
                    }
                }
            }
            else
            {
                //Create a dataset with having a datatable for task history file.

                PrepareTaskHistory();
            }
        }

        /// <summary>
        /// Unlock already running History
        /// </summary>
        public void UnlockTaskHistory()
        {
            try
            {
                // Staging structures with the same columns as the history table, reused for every
                // subfolder's file.
                DataSet lDataSetAllTaskHistory = new DataSet("TaskHistory");
                DataTable lDataTableAllTaskHistory = new DataTable("TaskHistory");
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("TaskName", typeof(System.String), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("TaskType", typeof(System.String), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("StartTime", typeof(System.DateTime), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("EndTime", typeof(System.DateTime), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("Remarks", typeof(System.String), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("SourceDomainUserName", typeof(System.String), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("Unlock", typeof(System.Boolean), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("Unread", typeof(System.Boolean), "", MappingType.Attribute));

                lDataTableAllTaskHistory.Columns.Add(new DataColumn("JobId", typeof(System.String), "", MappingType.Attribute));
                lDataTableAllTaskHistory.Columns.Add(new DataColumn("ActivityLogPath", typeof(System.String), "", MappingType.Attribute));

                lDataSetAllTaskHistory.Tables.Add(lDataTableAllTaskHistory);

                //Get the base folder path for task history for current task.
                string strBaseFolderPath = Path.Combine(TaskManagerBase.TaskHistoryFolderPath, _strTaskName);

                //Get all the TaskHistory file from the Sub directories of Base folder path.
                if (System.IO.Directory.Exists(strBaseFolderPath))
                {
                    // Unlike PrepareTaskHistory, the only catch here is outside the loop, so an
                    // exception on one file stops the processing of all the remaining subfolders.
                    foreach (string subDirectory in System.IO.Directory.GetDirectories(strBaseFolderPath))
                    {
                        string subDirectoryPath = System.IO.Path.Combine(subDirectory, "TaskHistory.xml");
                        if (File.Exists(subDirectoryPath))
                        {
                            if (File.Exists(subDirectoryPath))
                                lDataTableAllTaskHistory.ReadXml(subDirectoryPath);
                            if (lDataTableAllTaskHistory != null)
                            {
                                foreach (DataRow dataRow in lDataTableAllTaskHistory.Rows)
                                {
                                    // Every row in the file is flagged, whatever its task name,
                                    // and each change is accepted so the write carries no pending
                                    // state.
                                    dataRow["Unlock"] = true;
                                    dataRow.AcceptChanges();
                                }
                                lDataTableAllTaskHistory.AcceptChanges();
                                lDataSetAllTaskHistory.AcceptChanges();
                                // Overwrites the same file that was just read, in UTF-16.
                                using (XmlTextWriter writer = new XmlTextWriter(subDirectoryPath, System.Text.Encoding.Unicode))
                                {

                                    lDataSetAllTaskHistory.WriteXml(writer);
                                    writer.Flush();
                                    writer.Close();
                                }
                                // Clearing keeps this file's rows from being written into the next
                                // subfolder's file.
                                lDataTableAllTaskHistory.Clear();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "UnlockTaskHistory",
                        ex.Message);
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Once both fields are nulled, a later property access loads the history again instead of
        /// using disposed objects.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (_dataTableTaskHistory != null)
                {
                    _dataTableTaskHistory.Dispose();
                    _dataTableTaskHistory = null;
                }
                if (_dataSetTaskHistory != null)
                {
                    _dataSetTaskHistory.Dispose();
                    _dataSetTaskHistory = null;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskHistoryBase",
                        "Dispose",
                        ex.Message);
            }
        }

        #endregion

        #endregion
    }
}
