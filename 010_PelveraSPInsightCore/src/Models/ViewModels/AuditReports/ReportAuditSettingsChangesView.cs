/*
 * Presents one settings-change audit record: the site, the old and new settings, when the change
 * happened, and who made it by name and by ID. The constructor assigns the seven values unchanged.
 * Old and new settings stay as strings, so no comparison is made here.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditSettingsChangesView
    {

        public ReportAuditSettingsChangesView(ReportAuditSettingsChanges AuditReportSettings)
        {

            try
            {
                // Null input leaves the strings null and occurred at DateTime.MinValue.
                if (AuditReportSettings != null)
                {
                    web_URL = AuditReportSettings.web_URL;
                    web_Title = AuditReportSettings.web_Title;
                    old_Settings = AuditReportSettings.old_Settings;
                    new_Settings = AuditReportSettings.new_Settings;
                    occurred = AuditReportSettings.occurred;
                    performed_By = AuditReportSettings.performed_By;
                    // Here the source and the view both use performed_By_Id, whereas the
                    // log-trimming view's property is performed_By_ID. The two views cannot be
                    // swapped by property name.
                    performed_By_Id = AuditReportSettings.performed_By_Id;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web URL")]
        public string web_URL { get; set; }
        [DisplayName("Web Title")]
        public string web_Title { get; set; }
        [DisplayName("Old Settings")]
        public string old_Settings { get; set; }
        [DisplayName("New Settings")]
        public string new_Settings { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
        [DisplayName("Performed By ID")]
        public string performed_By_Id { get; set; }
    }
}
