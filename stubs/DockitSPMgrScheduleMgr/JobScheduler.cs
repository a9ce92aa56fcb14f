// Stands in for the COM class DockitSPMgrScheduleMgr.JobScheduler (the product's job scheduler),
// reached late-bound through its ProgID. It works on the scheduled-task store of the
// Pelvera.Windows.Application.Schedule stand-in: a started task runs its job runner at once.
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using Pelvera.Windows.Application.Schedule;

namespace DockitSPMgrScheduleMgr
{
    [ComVisible(true)]
    [ProgId("DockitSPMgrScheduleMgr.JobScheduler")]
    [Guid("5E0C7A52-3B7D-4F0A-9C55-1A7E2B6D9F41")]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    public partial class JobScheduler
    {
        /// <summary>Handle under which the product's tasks are kept apart from others.</summary>
        public string ScheduleHandle { get; set; }

        /// <summary>The scheduled job of that name, or null when none is scheduled.</summary>
        public ScheduledJob Job(string taskName)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(taskName);
            return record == null ? null : new ScheduledJob(taskName, record);
        }

        /// <summary>The scheduled job of that name, opened for reading its schedule.</summary>
        public ScheduledJob EditTask(string taskName)
        {
            return Job(taskName);
        }

        /// <summary>Runs the task's job runner now, as the scheduler does when the task is triggered.</summary>
        public void StartTask(string taskName)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(taskName);
            string runner = record != null && !string.IsNullOrEmpty(record.RunnerPath)
                ? record.RunnerPath
                : ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath;
            if (string.IsNullOrEmpty(runner))
            {
                runner = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DockitSPMgrJob.exe");
            }

            Process process = new Process();
            process.StartInfo.FileName = runner;
            process.StartInfo.Arguments = "\"" + (taskName ?? string.Empty).Replace("\"", "\\\"") + "\"";
            process.StartInfo.UseShellExecute = false;
            process.EnableRaisingEvents = true;
            if (record != null)
            {
                record.Running = true;
                record.LastRunTime = DateTime.Now;
                ScheduleTaskStore.Write(taskName, record);
                process.Exited += (sender, e) =>
                {
                    ScheduleTaskStore.Record done = ScheduleTaskStore.Read(taskName);
                    if (done != null)
                    {
                        done.Running = false;
                        done.LastRunStatus = "The task completed with an exit code of (" + process.ExitCode + ").";
                        ScheduleTaskStore.Write(taskName, done);
                    }
                };
            }
            process.Start();
        }
    }

    /// <summary>One scheduled job as the scheduler hands it out.</summary>
    [ComVisible(true)]
    public partial class ScheduledJob
    {
        private readonly ScheduleTaskStore.Record record;

        internal ScheduledJob(string name, ScheduleTaskStore.Record record)
        {
            Name = name;
            this.record = record;
        }

        public string Name { get; private set; }

        /// <summary>Account the job runs under.</summary>
        public string Account
        {
            get { return record.Settings == null ? null : record.Settings.UserName; }
        }

        /// <summary>Text of each schedule of the job (one per job here).</summary>
        public object GetSchedules(object scheduleSettings)
        {
            ScheduleTaskSettings settings = record.Settings;
            string text = settings == null
                ? string.Empty
                : settings.ScheduleRunType + " from " + settings.StartDate + " " + settings.StartTime;
            return new string[] { text };
        }
    }
}
