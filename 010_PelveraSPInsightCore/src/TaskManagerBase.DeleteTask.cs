namespace Pelvera.SPInsight.Core
{
    using System;
    using System.IO;
    using Pelvera.Windows.Application.Logging;

    public partial class TaskManagerBase
    {
        /// <summary>Deletes a saved task: its folder under the tasks folder, with its settings.</summary>
        public void DeleteTask(string taskName)
        {
            try
            {
                string taskFolder = Path.Combine(TasksFolderPath, taskName);
                if (Directory.Exists(taskFolder))
                {
                    Directory.Delete(taskFolder, true);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskManagerBase", "DeleteTask", taskName, ex.Message);
            }
        }
    }
}
