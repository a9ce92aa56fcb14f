// The display rows of the security reports whose data models 010 holds (Models/DataModels/SecurityReports)
// and whose views it lacks; written like its other security views.
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports
{
    /// <summary>
    /// Display row of the same as parent permissions security report. Each property's DisplayName gives
    /// the grid column caption and the column list the report dictionary builds.
    /// </summary>
    public class ReportSameAsParentPermissionsView
    {
        public ReportSameAsParentPermissionsView(Pelvera.SPInsight.Core.Models.DataModels.SecurityReports.ReportSameAsParentPermissions record)
        {
            if (record != null)
            {
                Type = record.Type;
                Url = record.Url;
                Title = record.Title;
                Parent_Url = record.Parent_Url;
                Parent_Title = record.Parent_Title;
            }
        }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("URL")]
        public string Url { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Parent Url")]
        public string Parent_Url { get; set; }

        [DisplayName("Parent Title")]
        public string Parent_Title { get; set; }
    }
}
