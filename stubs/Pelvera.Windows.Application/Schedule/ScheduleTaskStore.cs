// Stands in for the Windows Task Scheduler store behind Pelvera.Windows.Application.Schedule:
// each named task is one XML file in the user's application data folder.
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;

namespace Pelvera.Windows.Application.Schedule
{
    public static partial class ScheduleTaskStore
    {
        private static readonly object syncRoot = new object();

        /// <summary>One scheduled task: its settings and what the scheduler knows about it.</summary>
        [Serializable]
        public partial class Record
        {
            public ScheduleTaskSettings Settings { get; set; }

            public string RunnerPath { get; set; }

            public string ProgId { get; set; }

            public string ScheduleHandle { get; set; }

            public string ProtectedPassword { get; set; }

            public DateTime? LastRunTime { get; set; }

            public string LastRunStatus { get; set; }

            public bool Running { get; set; }
        }

        /// <summary>Folder holding one file per scheduled task of this user.</summary>
        public static string StoreFolder
        {
            get
            {
                string root = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                if (string.IsNullOrEmpty(root))
                {
                    root = Path.GetTempPath();
                }
                return Path.Combine(Path.Combine(root, "Pelvera"), "Scheduled Tasks");
            }
        }

        public static Record Read(string taskName)
        {
            if (string.IsNullOrEmpty(taskName))
            {
                return null;
            }

            string file = FileOf(taskName);
            lock (syncRoot)
            {
                if (!File.Exists(file))
                {
                    return null;
                }
                using (FileStream stream = File.OpenRead(file))
                {
                    return (Record)new XmlSerializer(typeof(Record)).Deserialize(stream);
                }
            }
        }

        public static void Write(string taskName, Record record)
        {
            string file = FileOf(taskName);
            lock (syncRoot)
            {
                Directory.CreateDirectory(StoreFolder);
                using (FileStream stream = new FileStream(file, FileMode.Create, FileAccess.Write))
                {
                    new XmlSerializer(typeof(Record)).Serialize(stream, record);
                }
            }
        }

        public static void Delete(string taskName)
        {
            if (string.IsNullOrEmpty(taskName))
            {
                return;
            }

            string file = FileOf(taskName);
            lock (syncRoot)
            {
                if (File.Exists(file))
                {
                    File.Delete(file);
                }
            }
        }

        /// <summary>The task name of a task name or of a scheduler task object (its Name/TaskName property).</summary>
        public static string TaskNameOf(object task)
        {
            if (task == null)
            {
                return null;
            }
            string name = task as string;
            if (name != null)
            {
                return name;
            }
            foreach (string propertyName in new[] { "Name", "TaskName", "ScheduleTaskName" })
            {
                PropertyInfo property = task.GetType().GetProperty(propertyName, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (property != null && property.GetIndexParameters().Length == 0)
                {
                    object value = property.GetValue(task, null);
                    if (value != null)
                    {
                        return value.ToString();
                    }
                }
            }
            return task.ToString();
        }

        public static string ProtectPassword(string password)
        {
            if (string.IsNullOrEmpty(password))
            {
                return null;
            }
            byte[] data = ProtectedData.Protect(Encoding.UTF8.GetBytes(password), null, DataProtectionScope.CurrentUser);
            return Convert.ToBase64String(data);
        }

        public static string UnprotectPassword(string protectedPassword)
        {
            if (string.IsNullOrEmpty(protectedPassword))
            {
                return null;
            }
            byte[] data = ProtectedData.Unprotect(Convert.FromBase64String(protectedPassword), null, DataProtectionScope.CurrentUser);
            return Encoding.UTF8.GetString(data);
        }

        /// <summary>First time at or after 'from' at which the settings trigger the task; null when there is none.</summary>
        public static DateTime? NextRunTime(ScheduleTaskSettings settings, DateTime from)
        {
            DateTime startDate;
            if (!DateTime.TryParse(settings.StartDate, out startDate))
            {
                startDate = DateTime.Today;
            }
            DateTime startTime;
            TimeSpan timeOfDay = DateTime.TryParse(settings.StartTime, out startTime) ? startTime.TimeOfDay : TimeSpan.Zero;
            DateTime start = startDate.Date + timeOfDay;
            DateTime earliest = start > from ? start : from;

            switch (settings.ScheduleRunType)
            {
                case ScheduleTaskRunType.Once:
                    return start >= from ? start : (DateTime?)null;

                case ScheduleTaskRunType.Daily:
                    {
                        int interval = Math.Max(1, settings.DaysInterval);
                        if (start >= from)
                        {
                            return start;
                        }
                        int periods = (int)Math.Ceiling((from - start).TotalDays / interval);
                        DateTime next = start.AddDays((double)periods * interval);
                        return next < from ? next.AddDays(interval) : next;
                    }

                case ScheduleTaskRunType.Weekly:
                    {
                        int interval = Math.Max(1, settings.WeeksInterval);
                        DateTime firstWeek = start.Date.AddDays(-(((int)start.DayOfWeek + 6) % 7));
                        for (DateTime day = earliest.Date; day <= earliest.Date.AddDays(7 * interval + 7); day = day.AddDays(1))
                        {
                            int week = (int)((day - firstWeek).TotalDays / 7);
                            DateTime candidate = day + timeOfDay;
                            if (week % interval == 0 && IsSelectedDay(settings.SelectedWeekDays, day, start) && candidate >= earliest)
                            {
                                return candidate;
                            }
                        }
                        return null;
                    }

                case ScheduleTaskRunType.Monthly:
                case ScheduleTaskRunType.DayOfTheWeekOfEveryMonth:
                    {
                        DateTime month = new DateTime(earliest.Year, earliest.Month, 1);
                        for (int i = 0; i < 48; i++, month = month.AddMonths(1))
                        {
                            if (!IsSelectedMonth(settings.SelectedMonths, month))
                            {
                                continue;
                            }
                            DateTime? day = settings.ScheduleRunType == ScheduleTaskRunType.Monthly
                                ? DayOfMonth(month, settings.DayOfMonth)
                                : WeekDayOfMonth(month, settings.WeekPart, settings.WeekDays);
                            if (day.HasValue && day.Value + timeOfDay >= earliest)
                            {
                                return day.Value + timeOfDay;
                            }
                        }
                        return null;
                    }

                default:
                    return null;
            }
        }

        private static bool IsSelectedDay(string selectedWeekDays, DateTime day, DateTime start)
        {
            if (string.IsNullOrEmpty(selectedWeekDays))
            {
                return day.DayOfWeek == start.DayOfWeek;
            }
            return selectedWeekDays.ToUpperInvariant().Contains(day.DayOfWeek.ToString().ToUpperInvariant());
        }

        private static bool IsSelectedMonth(string selectedMonths, DateTime month)
        {
            if (string.IsNullOrEmpty(selectedMonths))
            {
                return true;
            }
            string name = DateTimeFormatInfo.InvariantInfo.GetMonthName(month.Month).ToUpperInvariant();
            foreach (string part in selectedMonths.Split(new[] { '|', ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (string.Equals(part.Trim(), name, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        private static DateTime? DayOfMonth(DateTime month, int dayOfMonth)
        {
            if (dayOfMonth < 1 || dayOfMonth > DateTime.DaysInMonth(month.Year, month.Month))
            {
                return null;
            }
            return month.AddDays(dayOfMonth - 1);
        }

        private static DateTime? WeekDayOfMonth(DateTime month, ScheduleTaskWeekPart weekPart, ScheduleTaskWeekDays weekDay)
        {
            DayOfWeek dayOfWeek = (DayOfWeek)(((int)weekDay + 1) % 7);
            if (weekPart == ScheduleTaskWeekPart.Last)
            {
                DateTime last = month.AddMonths(1).AddDays(-1);
                while (last.DayOfWeek != dayOfWeek)
                {
                    last = last.AddDays(-1);
                }
                return last;
            }
            if (weekPart < ScheduleTaskWeekPart.First || weekPart > ScheduleTaskWeekPart.Last)
            {
                return null;
            }
            DateTime first = month;
            while (first.DayOfWeek != dayOfWeek)
            {
                first = first.AddDays(1);
            }
            return first.AddDays(7 * (int)weekPart);
        }

        private static string FileOf(string taskName)
        {
            return Path.Combine(StoreFolder, Uri.EscapeDataString(taskName) + ".xml");
        }
    }
}
