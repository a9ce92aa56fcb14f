namespace Pelvera.SPInsight.Core
{
    using System.Data;
    using System.IO;

    public partial class TaskManagerBase
    {
        /// <summary>
        /// The history of the task runs kept in TaskHistory.xml at the root of the history folder
        /// (where TaskBase saves a run that has no HistoryPath), keyed by task name and start time
        /// as DeleteTaskHistory expects; its DataSet is what DeleteTaskHistory writes back.
        /// </summary>
        public DataTable TaskHistoryTable
        {
            get { return new TaskHistoryBase(string.Empty, string.Empty, Path.Combine(TaskHistoryFolderPath, "TaskHistory.xml")).TaskHistoryTable; }
        }
    }
}
