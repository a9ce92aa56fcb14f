/*
 * Defines the row shape for a recycle bin report. Each instance carries web-level fields (URL,
 * title, item count) alongside the fields of one deleted item: who deleted and created it, where
 * it came from, and its size.
 */
using System;

using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportRecycleBinSummary
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }
        public int Number_Of_Items { get; set; }
        public String Item_Id { get; set;}
        public String Item_Name { get; set; }
        public String Item_Type { get; set; }
        public String Original_Location { get; set; }
        /// <summary>
        /// Nullable, so a row can have no deletion date; it reads as null rather than
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? Deleted_Date { get; set; }
        public String Deleted_By { get; set; }
        public String Deleted_By_ID { get; set; }
        public String Deleted_By_Email { get; set; }
        public String Created_By { get; set; }
        public String Created_By_ID { get; set; }
        public String Created_By_Email { get; set; }
        /// <summary>
        /// A double, not an int, so fractional sizes are kept as given.
        /// </summary>
        public double Size { get; set; }
    }
}
