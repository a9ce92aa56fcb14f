// Stands in for the maker's Pelvera.Windows.Application.Schedule.ScheduleTaskSettings (a Windows Task Scheduler task of the product).
// Windows Task Scheduler is a host and is not rebuilt: each named task is kept in a per-user
// file (see ScheduleTaskStore) that LoadScheduleSettings reads back and the static queries
// answer from. Nothing is started by it.
using System;
using System.Xml.Serialization;

namespace Pelvera.Windows.Application.Schedule
{
    [Serializable]
    public partial class ScheduleTaskSettings
    {
        private static string productScheduleProgId;
        private static string productScheduleHandle;

        public ScheduleTaskSettings()
        {
            ScheduleRunType = ScheduleTaskRunType.Daily;
            DaysInterval = 1;
            WeeksInterval = 1;
            DayOfMonth = 1;
            StartDate = DateTime.Today.ToString();
            StartTime = DateTime.Now.ToString("HH:mm");
            SelectedWeekDays = string.Empty;
            SelectedMonths = string.Empty;
        }

        public ScheduleTaskSettings(string taskName)
            : this()
        {
            ScheduleTaskName = taskName;
        }

        #region Task settings

        public string ScheduleTaskName { get; set; }

        public string ScheduleTaskDescription { get; set; }

        /// <summary>When false, saving removes the task from the scheduler.</summary>
        public bool EnableSchedule { get; set; }

        /// <summary>Account the task runs as.</summary>
        public string UserName { get; set; }

        /// <summary>Password of UserName; kept by the scheduler store, never written with the settings.</summary>
        [XmlIgnore]
        public string Password { get; set; }

        [XmlIgnore]
        public bool HasPasswordChanged { get; set; }

        public ScheduleTaskRunType ScheduleRunType { get; set; }

        /// <summary>Start date as the pages write it (DateTime.ToString()).</summary>
        public string StartDate { get; set; }

        /// <summary>Start time as "HH:mm".</summary>
        public string StartTime { get; set; }

        public int DaysInterval { get; set; }

        public int WeeksInterval { get; set; }

        /// <summary>Upper-case day names joined by " | " (e.g. "MONDAY | FRIDAY").</summary>
        public string SelectedWeekDays { get; set; }

        /// <summary>Upper-case month names joined by " | " (e.g. "JANUARY | MARCH").</summary>
        public string SelectedMonths { get; set; }

        public int DayOfMonth { get; set; }

        public ScheduleTaskWeekPart WeekPart { get; set; }

        public ScheduleTaskWeekDays WeekDays { get; set; }

        #endregion

        #region Product scheduler

        /// <summary>Program the task starts (the product's task runner).</summary>
        public static string ScheduleTaskRunnerAbsolutePath { get; set; }

        /// <summary>Tells the scheduler which product scheduler (ProgID and handle) owns the tasks.</summary>
        public static void AssociateProductScheduleHandle(string progId, string scheduleHandle)
        {
            productScheduleProgId = progId;
            productScheduleHandle = scheduleHandle;
        }

        public static string ProductScheduleProgId
        {
            get { return productScheduleProgId; }
        }

        public static string ProductScheduleHandle
        {
            get { return productScheduleHandle; }
        }

        #endregion

        #region Load and save

        /// <summary>Reads the task named ScheduleTaskName back from the scheduler; a task not scheduled leaves EnableSchedule false.</summary>
        public void LoadScheduleSettings()
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(ScheduleTaskName);
            if (record == null || record.Settings == null)
            {
                EnableSchedule = false;
                return;
            }

            ScheduleTaskSettings stored = record.Settings;
            ScheduleTaskDescription = stored.ScheduleTaskDescription;
            EnableSchedule = stored.EnableSchedule;
            UserName = stored.UserName;
            Password = ScheduleTaskStore.UnprotectPassword(record.ProtectedPassword);
            HasPasswordChanged = false;
            ScheduleRunType = stored.ScheduleRunType;
            StartDate = stored.StartDate;
            StartTime = stored.StartTime;
            DaysInterval = stored.DaysInterval;
            WeeksInterval = stored.WeeksInterval;
            SelectedWeekDays = stored.SelectedWeekDays;
            SelectedMonths = stored.SelectedMonths;
            DayOfMonth = stored.DayOfMonth;
            WeekPart = stored.WeekPart;
            WeekDays = stored.WeekDays;
        }

        /// <summary>Schedules the task (EnableSchedule) or removes it from the scheduler.</summary>
        public void SaveScheduleSettings()
        {
            if (string.IsNullOrEmpty(ScheduleTaskName))
            {
                throw new InvalidOperationException("The schedule task has no name.");
            }

            if (!EnableSchedule)
            {
                ScheduleTaskStore.Delete(ScheduleTaskName);
                return;
            }

            ScheduleTaskStore.Record previous = ScheduleTaskStore.Read(ScheduleTaskName);
            ScheduleTaskStore.Record record = new ScheduleTaskStore.Record();
            record.Settings = this;
            record.RunnerPath = ScheduleTaskRunnerAbsolutePath;
            record.ProgId = productScheduleProgId;
            record.ScheduleHandle = productScheduleHandle;
            if (previous != null)
            {
                record.ProtectedPassword = previous.ProtectedPassword;
                record.LastRunTime = previous.LastRunTime;
                record.LastRunStatus = previous.LastRunStatus;
                record.Running = previous.Running;
            }
            if (HasPasswordChanged || previous == null || !string.IsNullOrEmpty(Password))
            {
                record.ProtectedPassword = ScheduleTaskStore.ProtectPassword(Password);
            }
            ScheduleTaskStore.Write(ScheduleTaskName, record);
            HasPasswordChanged = false;
        }

        #endregion

        #region Task queries

        /// <summary>True when a task of that name is scheduled (for this product's scheduler when productTaskOnly).</summary>
        public static bool IsTaskExists(string taskName, bool productTaskOnly)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(taskName);
            if (record == null)
            {
                return false;
            }
            if (productTaskOnly && !string.IsNullOrEmpty(productScheduleHandle) && !string.IsNullOrEmpty(record.ScheduleHandle))
            {
                return string.Equals(record.ScheduleHandle, productScheduleHandle, StringComparison.OrdinalIgnoreCase);
            }
            return true;
        }

        /// <summary>True while the scheduler reports the task as running.</summary>
        public static bool IsTaskRunning(string taskName)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(taskName);
            return record != null && record.Running;
        }

        /// <summary>Removes the task from the scheduler.</summary>
        public static void DeleteTask(string taskName)
        {
            ScheduleTaskStore.Delete(taskName);
        }

        /// <summary>Next run time of a task (its name, or a scheduler task object with a name), as text.</summary>
        public static string GetNextRunTime(object task)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(ScheduleTaskStore.TaskNameOf(task));
            if (record == null || record.Settings == null)
            {
                return "Never";
            }
            if (record.Settings.ScheduleRunType == ScheduleTaskRunType.AtSystemStartup)
            {
                return "At system startup";
            }
            DateTime? next = ScheduleTaskStore.NextRunTime(record.Settings, DateTime.Now);
            return next.HasValue ? next.Value.ToString() : "Never";
        }

        /// <summary>Last run time of a task, as text.</summary>
        public static string GetLastRunTime(object task)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(ScheduleTaskStore.TaskNameOf(task));
            if (record == null || !record.LastRunTime.HasValue)
            {
                return "Never";
            }
            return record.LastRunTime.Value.ToString();
        }

        /// <summary>Description of the last run's result.</summary>
        public static string GetLastRunStatusDescription(object task)
        {
            ScheduleTaskStore.Record record = ScheduleTaskStore.Read(ScheduleTaskStore.TaskNameOf(task));
            if (record == null)
            {
                return "The task does not exist.";
            }
            if (record.Running)
            {
                return "The task is currently running.";
            }
            if (string.IsNullOrEmpty(record.LastRunStatus))
            {
                return "The task has not yet run.";
            }
            return record.LastRunStatus;
        }

        #endregion
    }
}
