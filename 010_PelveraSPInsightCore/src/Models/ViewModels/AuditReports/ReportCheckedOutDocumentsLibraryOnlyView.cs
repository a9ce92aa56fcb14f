/*
 * Presents one checked-out document: its URL, creator and creation date, size, who checked it out
 * and when, and the check-out status. The constructor assigns the seven values unchanged from the
 * data row. This includes size, which is assigned as a double with no unit conversion.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportCheckedOutDocumentsLibraryOnlyView
    {
        public ReportCheckedOutDocumentsLibraryOnlyView(ReportCheckedOutDocumentsLibraryOnly AuditCheckedOut)
        {
            try
            {
                // A null row leaves the strings null, both dates at DateTime.MinValue and size at
                // 0.
                if (AuditCheckedOut != null)
                {
                    item_URL = AuditCheckedOut.item_URL;
                    created_By = AuditCheckedOut.created_By;
                    created_Date = AuditCheckedOut.created_Date;
                    size = AuditCheckedOut.size;
                    checked_Out_By = AuditCheckedOut.checked_Out_By;
                    checked_Out_Date = AuditCheckedOut.checked_Out_Date;
                    check_Out_Status = AuditCheckedOut.check_Out_Status;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("List Item Url")]
        public string item_URL { get; set; }
        [DisplayName("Created By")]
        public string created_By { get; set; }
        [DisplayName("Created Date")]
        public DateTime created_Date { get; set; }
        /// <summary>
        /// The label states megabytes, but this class does no conversion. The source value must
        /// already be in that unit for the label to hold.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double size { get; set; }
        [DisplayName("Checked-out By")]
        public string checked_Out_By { get; set; }
        [DisplayName("Checked-out Date")]
        public DateTime checked_Out_Date { get; set; }
        [DisplayName("Checked-out Status")]
        public string check_Out_Status { get; set; }
    }
}
