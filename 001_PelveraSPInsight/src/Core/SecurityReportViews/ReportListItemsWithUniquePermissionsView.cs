// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the list items with unique permissions security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListItemsWithUniquePermissionsView
    {
        public ReportListItemsWithUniquePermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListItemsWithUniquePermissions record)
        {
            if (record != null)
            {
                Item_URL = record.Item_URL;
                Item_Name = record.Item_Name;
                Created_Date = record.Created_Date;
                Modified_Date = record.Modified_Date;
                Group_Or_Users = record.Group_Or_Users;
                Display_Name = record.Display_Name;
                Permission_Levels = record.Permission_Levels;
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

        [DisplayName("Group Or Users")]
        public string Group_Or_Users { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }
    }
}
