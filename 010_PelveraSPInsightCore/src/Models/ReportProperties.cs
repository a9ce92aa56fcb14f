/*
 * Carries a report's parameters in memory as settable properties, with the same fields that
 * ReportInformation persists plus a task name.
 */
using System;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    public class ReportProperties
    {
        public int Scope { get; set; }
        public string Name { get; set; }
        public string Url { get; set; }
        public long UserId { get; set; }
        public string UserName { get; set; }

        public string DateRange { get; set; }
        public int Days { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public bool HasDateRange { get; set; }
        public string Category { get; set; }

        public string reportADScope { get; set; }

        public string reportADUsers { get; set; }

        public string ADServerName { get; set; }

        public string ListTemplates { get; set; }

        public bool isLastVisitedDateNeeded { get; set; }
        public string TaskName { get; set; }

        /// <summary>
        /// Sets only the name, URL, user id and user name. The rest keep type defaults until
        /// assigned: null strings, zero numbers, DateTime.MinValue dates and false flags, unlike
        /// ReportInformation, whose strings start blank.
        /// </summary>
        public ReportProperties(string name, string url, long userId, string userName)
        {
            Name = name;
            Url = url;
            UserId = userId;
            UserName = userName;
        }
    }
}
