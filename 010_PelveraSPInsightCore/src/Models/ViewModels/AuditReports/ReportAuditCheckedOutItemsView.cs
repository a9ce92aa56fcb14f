/*
 * Turns one checked-out audit record into a display row by copying its URL, item type, item name,
 * time and user into captioned properties. With a null record every string stays null and occurred
 * stays DateTime.MinValue. An exception during the copy is swallowed with no log entry, so only
 * earlier assignments take effect.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditCheckedOutItemsView
    {
        /// <summary>
        /// Constructor of the AuditCheckedOutItemsView object.
        /// </summary>
        /// <param name="auditCheckedOut">AuditCheckedOutItems DataModels.</param>
        public ReportAuditCheckedOutItemsView(ReportAuditCheckedOutItems auditCheckedOut)
        {
            try
            {
                if (auditCheckedOut != null)
                {
                    item_URL = auditCheckedOut.item_URL;
                    item_Type = auditCheckedOut.item_Type;
                    item_Name = auditCheckedOut.item_Name;
                    occurred = auditCheckedOut.occurred;
                    performed_By = auditCheckedOut.performed_By;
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
        /// occurred stays a DateTime rather than text, so any display formatting happens where it
        /// is shown.
        /// </summary>
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }

        [DisplayName("Performed By")]
        public String performed_By { get; set; }

        #endregion
    }
}
