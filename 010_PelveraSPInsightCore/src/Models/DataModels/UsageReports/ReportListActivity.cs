/*
 * Report row summarising a list's first and last recorded activity, each given as an item name and
 * URL, a date, a user and a transaction, under a JobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportListActivity
    {
        [Key]
        public Int32 Id { get; set; }
        public Int32 jobId { get; set; }
        public string List_URL { get; set; }
        public string List_Name { get; set; }
        public string First_Activity_Item_Name { get; set; }
        public string First_Activity_Item_URL { get; set; }
        /// <summary>
        /// Both activity dates are non-nullable, so an unset date reads as DateTime.MinValue, not
        /// null.
        /// </summary>
        public DateTime First_Activity_Date { get; set; }
        public string First_Activity_UserName { get; set; }
        public string First_Activity_Transaction { get; set; }
        public string Last_Activity_Item_URL { get; set; }
        public string Last_Activity_Item_Name { get; set; }
        public DateTime Last_Activity_Date { get; set; }
        public string Last_Activity_UserName { get; set; }
        public string Last_Activity_Transaction { get; set; }
    }
}
