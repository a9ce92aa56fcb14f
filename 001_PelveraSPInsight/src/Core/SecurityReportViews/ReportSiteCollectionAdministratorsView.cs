// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the site collection administrators security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportSiteCollectionAdministratorsView
    {
        public ReportSiteCollectionAdministratorsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSiteCollectionAdministrators record)
        {
            if (record != null)
            {
                Web_Application = record.Web_Application;
                Site_Collection_URL = record.Site_Collection_URL;
                Created_Date = record.Created_Date;
                Admin_Type = record.Admin_Type;
                Admin_Name = record.Admin_Name;
                Admin_Login_Name = record.Admin_Login_Name;
                Admin_Email = record.Admin_Email;
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Site Collection URL")]
        public string Site_Collection_URL { get; set; }

        [DisplayName("Created Date")]
        public string Created_Date { get; set; }

        [DisplayName("Admin Type")]
        public string Admin_Type { get; set; }

        [DisplayName("Admin Name")]
        public string Admin_Name { get; set; }

        [DisplayName("Admin Login Name")]
        public string Admin_Login_Name { get; set; }

        [DisplayName("Admin Email")]
        public string Admin_Email { get; set; }
    }
}
