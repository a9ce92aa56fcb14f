/*
 * Defines the row shape for a version history report. Each instance gives an item's URL, its
 * latest version, its version count and one version's ID, author, dates, size and changed field
 * and value.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportVersionHistory
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Item_URL { get; set; }
        public String Latest_Version { get; set; }
        public int Number_Of_Versions { get; set; }
        public String Created_By { get; set; }
        public DateTime Created_Date { get; set; }
        /// <summary>
        /// A double, while Latest_Version is a string, so comparing the two requires a conversion.
        /// </summary>
        public Double Version_ID { get; set; }
        public String Modified_By { get; set; }
        public DateTime Modified_Date { get; set; }
        /// <summary>
        /// Nullable, so a version without a size keeps null rather than 0.
        /// </summary>
        public Double? Size { get; set; }
        public String Changed_Field { get; set; }
        public String Changed_Value { get; set; }
    }
}
