// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the limited access permissions security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportLimitedAccessPermissionsView
    {
        public ReportLimitedAccessPermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportLimitedAccessPermissions record)
        {
            if (record != null)
            {
                Login_Name = record.Login_Name;
                Display_Name = record.Display_Name;
                Account_Type = record.Account_Type;
                EMail = record.EMail;
                Job_Title = record.Job_Title;
                Permissions_Count = record.Permissions_Count;
            }
        }

        [DisplayName("Login Name")]
        public string Login_Name { get; set; }

        [DisplayName("Display Name")]
        public string Display_Name { get; set; }

        [DisplayName("Account Type")]
        public string Account_Type { get; set; }

        [DisplayName("EMail")]
        public string EMail { get; set; }

        [DisplayName("Job Title")]
        public string Job_Title { get; set; }

        [DisplayName("Permissions Count")]
        public string Permissions_Count { get; set; }
    }
}
