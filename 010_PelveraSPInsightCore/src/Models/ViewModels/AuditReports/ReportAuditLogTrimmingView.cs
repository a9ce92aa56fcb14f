/*
 * Presents one audit-log trimming record: the site, how many rows were removed, the date of the
 * last deletion, when the trim ran and who ran it. The constructor assigns the seven values from
 * the data row. The row count is an int and both dates are non-nullable, so a null row leaves 0
 * and DateTime.MinValue.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditLogTrimmingView
    {
        public ReportAuditLogTrimmingView(ReportAuditLogTrimming AuditLogTrim)
        {
            try
            {
                if (AuditLogTrim != null)
                {
                    web_URL = AuditLogTrim.web_URL;
                    web_Title = AuditLogTrim.web_Title;
                    number_Of_Rows_Deleted = AuditLogTrim.number_Of_Rows_Deleted;
                    date_Last_Deleted = AuditLogTrim.date_Last_Deleted;
                    occurred = AuditLogTrim.occurred;
                    performed_By = AuditLogTrim.performed_By;
                    // The source member is spelled performed_By_Id while this property is
                    // performed_By_ID. A rename on either side must keep this assignment in step.
                    performed_By_ID = AuditLogTrim.performed_By_Id;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Web Url")]
        public string web_URL { get; set; }
        [DisplayName("Web Title")]
        public string web_Title { get; set; }
        [DisplayName("Number Of Rows Deleted")]
        public int number_Of_Rows_Deleted { get; set; }
        [DisplayName("Last Deleted Date")]
        public DateTime date_Last_Deleted { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
        [DisplayName("Performed By ID")]
        public string performed_By_ID { get; set; }
    }
}
