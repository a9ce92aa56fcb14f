// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the site group settings security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportSiteGroupSettingsView
    {
        public ReportSiteGroupSettingsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteGroupSettings record)
        {
            if (record != null)
            {
                Web_URL = record.Web_URL;
                Web_Title = record.Web_Title;
                Group_Name = record.Group_Name;
                Inherit_Permissions = record.Inherit_Permissions;
                View_Membership = record.View_Membership;
                Edit_Membership = record.Edit_Membership;
                Join_Or_Leave_Group = record.Join_Or_Leave_Group;
                Auto_Accept = record.Auto_Accept;
                Permission_Levels = record.Permission_Levels;
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Group Name")]
        public string Group_Name { get; set; }

        [DisplayName("Inherit Permissions")]
        public string Inherit_Permissions { get; set; }

        [DisplayName("View Membership")]
        public string View_Membership { get; set; }

        [DisplayName("Edit Membership")]
        public string Edit_Membership { get; set; }

        [DisplayName("Join Or Leave Group")]
        public string Join_Or_Leave_Group { get; set; }

        [DisplayName("Auto Accept")]
        public string Auto_Accept { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }
    }
}
