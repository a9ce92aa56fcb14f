/*
 * Report row for one alert set on a list or item. It records the alert's owner, target user, type,
 * filter, frequency, delivery, status and schedule details, all as text under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportContentAlerts
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string Web_Url { get; set; }
        public string Web_Title { get; set; }
        public string List_Url { get; set; }
        public string List_Name { get; set; }
        public string Item_Name { get; set; }
        public string Alert_Title { get; set; }
        public string Owner { get; set; }
        public string Set_For { get; set; }
        public string Alert_Type { get; set; }
        public string Alert_Filter { get; set; }
        public string Alert_Frequency { get; set; }
        public string Delivery_Methods { get; set; }
        public string Alert_Status { get; set; }
        public string Email_Recipient { get; set; }
        /// <summary>
        /// Alert_Day and Alert_Time are separate strings, so ordering or comparing schedules means
        /// parsing both together.
        /// </summary>
        public string Alert_Day { get; set; }
        public string Alert_Time { get; set; }
    }
}
