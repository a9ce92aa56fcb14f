// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the list items with empty permission security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListItemsWithEmptyPermissionView
    {
        public ReportListItemsWithEmptyPermissionView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListItemsWithEmptyPermission record)
        {
            if (record != null)
            {
                Item_URL = record.Item_URL;
                Item_Name = record.Item_Name;
                Created_Date = record.Created_Date;
                Modified_Date = record.Modified_Date;
            }
        }

        [DisplayName("Item Url")]
        public string Item_URL { get; set; }

        [DisplayName("Item Name")]
        public string Item_Name { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }
    }
}
