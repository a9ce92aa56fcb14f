// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the list permissions security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportListPermissionsView
    {
        public ReportListPermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportListPermissions record)
        {
            if (record != null)
            {
                List_URL = record.List_URL;
                Base_Template = record.Base_Template;
                List_Name = record.List_Name;
                Account_Type = record.Account_Type;
                Groups_Or_Users = record.Groups_Or_Users;
                Display_Name = record.Display_Name;
                Full_Name = record.Full_Name;
                Designation = record.Designation;
                Company_Name = record.Company_Name;
                Description = record.Description;
                Group_Owner = record.Group_Owner;
                Permission_Levels = record.Permission_Levels;
                Group_Members = record.Group_Members;
            }
        }

        [DisplayName("List Url")]
        public string List_URL { get; set; }

        [DisplayName("Base Template")]
        public string Base_Template { get; set; }

        [DisplayName("List Name")]
        public string List_Name { get; set; }

        [DisplayName("Account Type")]
        public string Account_Type { get; set; }

        [DisplayName("Users/Groups")]
        public string Groups_Or_Users { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Full Name")]
        public string Full_Name { get; set; }

        [DisplayName("Designation")]
        public string Designation { get; set; }

        [DisplayName("Company Name")]
        public string Company_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Group Owner")]
        public string Group_Owner { get; set; }

        [DisplayName("Permission Levels")]
        public string Permission_Levels { get; set; }

        [DisplayName("Group Members")]
        public string Group_Members { get; set; }
    }
}
