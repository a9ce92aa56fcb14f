/*
 * Copies one checked-in audit record's URL, type, name, time and user into captioned properties
 * for display. A null record leaves the strings null and occurred at DateTime.MinValue. Any
 * exception during the copy is discarded without logging, keeping only the values assigned before
 * the failure.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditCheckedInItemsView
    {
        /// <summary>
        /// Constructor of the AuditCheckedInItemsView object.
        /// </summary>
        /// <param name="auditCheckedIn">ReportAuditCheckedInItems DataModels.</param>
        public ReportAuditCheckedInItemsView(DataModels.AuditReports.ReportAuditCheckedInItems auditCheckedIn)
        {
            try
            {
                if (auditCheckedIn != null)
                {
                    item_URL = auditCheckedIn.item_URL;
                    item_Type = auditCheckedIn.item_Type;
                    item_Name = auditCheckedIn.item_Name;
                    occurred = auditCheckedIn.occurred;
                    performed_By = auditCheckedIn.performed_By;
                }
            }
            catch (Exception ex)
            {
            }
        }

        #region Properties

        [DisplayName("List Item Url")]
        public String item_URL { get; set; }

        [DisplayName("Item Type")]
        public String item_Type { get; set; }

        [DisplayName("Item Name")]
        public String item_Name { get; set; }

        /// <summary>
        /// occurred is copied as a DateTime, so formatting is left to whatever displays it.
        /// </summary>
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }

        [DisplayName("Performed By")]
        public String performed_By { get; set; }

        #endregion
    }
}
