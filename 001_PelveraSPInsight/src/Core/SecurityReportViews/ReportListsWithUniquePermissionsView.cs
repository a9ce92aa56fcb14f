// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the lists with unique permissions security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListsWithUniquePermissionsView
    {
        public ReportListsWithUniquePermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListsWithUniquePermissions record)
        {
            if (record != null)
            {
                List_URL = record.List_URL;
                List_Title = record.List_Title;
                Groups_Or_Users = record.Groups_Or_Users;
                Display_Name = record.Display_Name;
                Description = record.Description;
            }
        }

        [DisplayName("List Url")]
        public string List_URL { get; set; }

        [DisplayName("List Title")]
        public string List_Title { get; set; }

        [DisplayName("Users/Groups")]
        public string Groups_Or_Users { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }
    }
}
