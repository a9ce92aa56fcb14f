using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.PolicyReports
{
    /// <summary>
    /// One row of regional settings for a web. Every value is kept as preformatted text.
    /// </summary>
    public class ReportRegionalSettingsView
    {
        /// <summary>
        /// A null source leaves every property null. The resulting row shows only empty cells.
        /// </summary>
        public ReportRegionalSettingsView(ReportRegionalSettings reginal)
        {
            if (reginal != null)
            {
                WebUrl = reginal.WebUrl;
                WebTitle = reginal.WebTitle;
                Locale = reginal.Locale;
                TimeZone = reginal.TimeZone;
                Calendar = reginal.Calendar;
                AlternateCalendar = reginal.AlternateCalendar;
                WorkDays = reginal.WorkDays;
                FirstDayOfWeek = reginal.FirstDayOfWeek;
                FirstWeekOfYear = reginal.FirstWeekOfYear;
                // StartTime, EndTime and TimeFormat are copied as text, so the row shows them
                // exactly as they were collected.
                StartTime = reginal.StartTime;
                EndTime = reginal.EndTime;
                TimeFormat = reginal.TimeFormat;
            }
        }
        /// <summary>
        /// Gets or sets the Web URL
        /// </summary>
        [DisplayName("Web URL")]
        public string WebUrl
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Web Title
        /// </summary>        
        [DisplayName("Web Title")]
        public string WebTitle
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Locale
        /// </summary>
        [DisplayName("Locale")]
        public string Locale
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Time Zone
        /// </summary>
        [DisplayName("Time Zone")]
        public string TimeZone
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Calendar
        /// </summary>
        [DisplayName("Calendar")]
        public string Calendar
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Alternate Calendar
        /// </summary>
        [DisplayName("Alternate Calendar")]
        public string AlternateCalendar
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Work Days
        /// </summary>
        [DisplayName("Work Days")]
        public string WorkDays
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the FirstDayOfWeek
        /// </summary>
        [DisplayName(" First Day of Week")]
        public string FirstDayOfWeek
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the First Week of Year
        /// </summary>
        [DisplayName("First Week of Year")]
        public string FirstWeekOfYear
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Start Time
        /// </summary>
        [DisplayName("Start Time")]
        public string StartTime
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the End Time
        /// </summary>
        [DisplayName("End Time")]
        public string EndTime
        {
            get;
            set;
        }
        /// <summary>
        /// Gets or sets the Time Format
        /// </summary>
        [DisplayName("Time Format")]
        public string TimeFormat
        {
            get;
            set;
        }
       
    }
}
