using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Runs the task jobs left in the job folder the main window creates at start
    /// (Documents\Dockit SharePoint Manager\Job): each file there names one saved task, which is
    /// started in the job process (DockitSPMgrJob.exe "task" /noprompt, as Run Now does) and the
    /// file removed. The main window's task runner loop calls StartTaskJob again and again.
    /// </summary>
    public sealed class TaskJobExecutor
    {
        /// <summary>How long StartTaskJob waits when no job is waiting.</summary>
        private static readonly TimeSpan IdleDelay = TimeSpan.FromSeconds(5);

        public static TaskJobExecutor Instance { get; } = new TaskJobExecutor();

        private TaskJobExecutor()
        {
        }

        private static string JobFolderPath
        {
            get { return Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Dockit SharePoint Manager\Job"; }
        }

        /// <summary>Starts the oldest waiting job, or waits a moment when there is none.</summary>
        public async Task StartTaskJob()
        {
            string jobFile = Directory.Exists(JobFolderPath)
                ? Directory.GetFiles(JobFolderPath).OrderBy(File.GetCreationTimeUtc).FirstOrDefault()
                : null;
            if (jobFile == null)
            {
                await Task.Delay(IdleDelay);
                return;
            }
            try
            {
                string taskName = File.ReadAllText(jobFile).Trim();
                File.Delete(jobFile);
                if (taskName != string.Empty)
                {
                    string jobRunner = Path.Combine(System.Windows.Forms.Application.StartupPath, "DockitSPMgrJob.exe");
                    Process.Start(new ProcessStartInfo(jobRunner, "\"" + taskName.Replace("\"", "\\\"") + "\" /noprompt"));
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskJobExecutor", "StartTaskJob", jobFile, ex.Message);
                await Task.Delay(IdleDelay);
            }
        }
    }
}
