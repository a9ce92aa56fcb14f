/*
 * Policy report row capturing one web's regional settings: locale, time zone, calendars, work
 * days, first day and week, working hours and time format. Each setting is kept as text, and jobID
 * ties the row to its run.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.PolicyReports
{
    public class ReportRegionalSettings
    {
        [Key]
        public int ID
        {
            get;
            set;
        }

        public string WebUrl
        {
            get;
            set;
        }

        public string WebTitle
        {
            get;
            set;
        }

        public string Locale
        {
            get;
            set;
        }

        public string TimeZone
        {
            get;
            set;
        }

        public string Calendar
        {
            get;
            set;
        }

        public string AlternateCalendar
        {
            get;
            set;
        }

        /// <summary>
        /// Work days are a single string, so no per-day structure is kept.
        /// </summary>
        public string WorkDays
        {
            get;
            set;
        }

        public string FirstDayOfWeek
        {
            get;
            set;
        }

        public string FirstWeekOfYear
        {
            get;
            set;
        }

        /// <summary>
        /// Start and end of the work day are text values, not times; comparing them needs parsing.
        /// </summary>
        public string StartTime
        {
            get;
            set;
        }

        public string EndTime
        {
            get;
            set;
        }

        public string TimeFormat
        {
            get;
            set;
        }

        /// <summary>
        /// Job id is int here, spelled jobID rather than jobId.
        /// </summary>
        public int jobID { get; set; }
    }
}
