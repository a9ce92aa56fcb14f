// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the site permission levels security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportSitePermissionLevelsView
    {
        public ReportSitePermissionLevelsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSitePermissionLevels record)
        {
            if (record != null)
            {
                Web_URL = record.Web_URL;
                Web_Title = record.Web_Title;
                Permission_Level = record.Permission_Level;
                Description = record.Description;
                Permissions = record.Permissions;
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Permission Level")]
        public string Permission_Level { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Permissions")]
        public string Permissions { get; set; }
    }
}
