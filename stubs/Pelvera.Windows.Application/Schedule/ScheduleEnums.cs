// Stands in for the maker's Pelvera.Windows.Application.Schedule enums (kinds of Windows scheduled task triggers).
using System.Xml.Serialization;

namespace Pelvera.Windows.Application.Schedule
{
    /// <summary>
    /// How a scheduled task is triggered. The order follows the run type lists of the schedule
    /// pages (Daily, Weekly, Monthly, Once, At System startup).
    /// </summary>
    public enum ScheduleTaskRunType
    {
        Daily = 0,
        Weekly = 1,
        Monthly = 2,
        Once = 3,
        AtSystemStartup = 4,
        DayOfTheWeekOfEveryMonth = 5,

        /// <summary>Another name of DayOfTheWeekOfEveryMonth.</summary>
        [XmlIgnore]
        MonthlyDOW = DayOfTheWeekOfEveryMonth,

        /// <summary>Another name of AtSystemStartup.</summary>
        [XmlIgnore]
        OnSystemStart = AtSystemStartup
    }

    /// <summary>Which week of the month a monthly day-of-week trigger uses.</summary>
    public enum ScheduleTaskWeekPart
    {
        First = 0,
        Second = 1,
        Third = 2,
        Fourth = 3,
        Last = 4
    }

    /// <summary>The day of the week a monthly day-of-week trigger uses.</summary>
    public enum ScheduleTaskWeekDays
    {
        Monday = 0,
        Tuesday = 1,
        Wednesday = 2,
        Thursday = 3,
        Friday = 4,
        Saturday = 5,
        Sunday = 6
    }
}
