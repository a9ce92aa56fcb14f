/*
 * Defines the row shape for a site summary report. Each instance describes one web by its author,
 * creation and last item change dates, two sizes and counts of sub-webs, users, groups, lists,
 * alerts, content types and site columns.
 */
using System;


using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportSiteSummary
    {
        [Key]
        public int Id { get; set; }
        public int jobId { get; set; }
        public String Web_URL { get; set; }
        public String Web_Title { get; set; }

        public String Author { get; set; }
        /// <summary>
        /// Both dates are non-nullable, so a missing value becomes DateTime.MinValue rather than
        /// null.
        /// </summary>
        public DateTime Created_Date { get; set; }
        public DateTime Last_Item_Modified_Date { get; set; }
        /// <summary>
        /// Web_Size and Cumulative_Size are separate doubles; nothing in this type ties one to the
        /// other.
        /// </summary>
        public Double Web_Size { get; set; }
        public Double Cumulative_Size { get; set; }
        public int Number_Of_Sub_Webs { get; set; }
        public int Number_Of_Users { get; set; }
        public int Number_Of_Groups { get; set; }
        public int Number_Of_Lists { get; set; }
        public int Number_Of_Alerts { get; set; }
        public int Number_Of_Content_Types { get; set; }
        public int Number_Of_Site_Columns { get; set; }
    }
}
