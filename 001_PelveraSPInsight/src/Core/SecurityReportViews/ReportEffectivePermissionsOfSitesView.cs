// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the effective permissions of sites security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportEffectivePermissionsOfSitesView
    {
        public ReportEffectivePermissionsOfSitesView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportEffectivePermissionsOfSites record)
        {
            if (record != null)
            {
                User_Or_Group = record.User_Or_Group;
                Display_Name = record.Display_Name;
                Web_URL = record.Web_URL;
                Web_Title = record.Web_Title;
                Account_Type = record.Account_Type;
                Permission_Inherited_From = record.Permission_Inherited_From;
                Permission_Levels = record.Permission_Levels;
                Description = record.Description;
            }
        }

        [DisplayName("User Or Group")]
        public string User_Or_Group { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Account Type")]
        public string Account_Type { get; set; }

        [DisplayName("Permission Inherited From")]
        public string Permission_Inherited_From { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }
    }
}
