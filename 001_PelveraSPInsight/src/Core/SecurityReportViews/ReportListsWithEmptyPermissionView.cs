// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the lists with empty permission security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListsWithEmptyPermissionView
    {
        public ReportListsWithEmptyPermissionView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListsWithEmptyPermission record)
        {
            if (record != null)
            {
                List_URL = record.List_URL;
                List_Title = record.List_Title;
                Created_Date = record.Created_Date;
                Modified_Date = record.Modified_Date;
                Number_Of_ListItems = record.Number_Of_ListItems;
                Description = record.Description;
            }
        }

        [DisplayName("List Url")]
        public string List_URL { get; set; }

        [DisplayName("List Title")]
        public string List_Title { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }

        [DisplayName("Number Of ListItems")]
        public int Number_Of_ListItems { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }
    }
}
