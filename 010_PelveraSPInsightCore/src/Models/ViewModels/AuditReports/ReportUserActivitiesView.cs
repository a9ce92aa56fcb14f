/*
 * Turns one user-activity record into a five-column report row, with captions taken from
 * DisplayName attributes. Fields are copied one to one. A null record leaves every column at its
 * default value.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportUserActivitiesView
    {
        public ReportUserActivitiesView(DataModels.AuditReports.ReportUserActivities activity)
        {
            try
            {
                if (activity != null)
                {
                    this.UserName = activity.UserName;
                    this.Url = activity.Url;
                    this.Title = activity.Title;
                    this.VisitedOn = activity.VisitedOn;
                    this.Type = activity.Type;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("User Name")]
        public string UserName { get; set; }

        [DisplayName("Url")]
        public string Url { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        /// <summary>
        /// A value type, so a null source record leaves it at DateTime.MinValue rather than null,
        /// which can appear in output as a real date.
        /// </summary>
        [DisplayName("Visited On")]
        public DateTime VisitedOn { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }
    }
}
