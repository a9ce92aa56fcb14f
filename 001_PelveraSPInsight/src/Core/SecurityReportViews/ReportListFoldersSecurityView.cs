// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the list folders security security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListFoldersSecurityView
    {
        public ReportListFoldersSecurityView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListFoldersSecurity record)
        {
            if (record != null)
            {
                Base_Template = record.Base_Template;
                Folder_Name = record.Folder_Name;
                Folder_URL = record.Folder_URL;
                Display_Name = record.Display_Name;
                Groups_Or_Users = record.Groups_Or_Users;
                Permission_Levels = record.Permission_Levels;
            }
        }

        [DisplayName("Base Template")]
        public string Base_Template { get; set; }

        [DisplayName("Folder Name")]
        public string Folder_Name { get; set; }

        [DisplayName("Folder URL")]
        public string Folder_URL { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Users/Groups")]
        public string Groups_Or_Users { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }
    }
}
