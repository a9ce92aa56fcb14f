/*
 * Builds a display row for one copy event in the audit log, taking the source URL and item name,
 * destination URL and item name, item type, time and user from the data model. A null record
 * leaves each string null and occurred at DateTime.MinValue. An exception while copying is dropped
 * silently rather than logged, and the row keeps whatever was assigned before it.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditCopiedItemsView
    {
        /// <summary>
        /// Constructor of the AuditCopiedItemsView object.
        /// </summary>
        /// <param name="auditCopied">AuditCopiedItems DataModels.</param>
        public ReportAuditCopiedItemsView(ReportAuditCopiedItems auditCopied)
        {
            try
            {
                if (auditCopied != null)
                {
                    source_URL = auditCopied.source_URL;
                    source_Item_Name = auditCopied.source_Item_Name;
                    destination_URL = auditCopied.destination_URL;
                    destination_Item_Name = auditCopied.destination_Item_Name;
                    occurred = auditCopied.occurred;
                    performed_By = auditCopied.performed_By;
                    item_Type = auditCopied.item_Type;
                }
            }
            catch (Exception ex)
            {
            }
        }

        #region Properties

        /// <summary>
        /// Source and destination each get a URL and an item name, so one row shows both ends of a
        /// single copy.
        /// </summary>
        [DisplayName("Source URL")]
        public String source_URL { get; set; }

        [DisplayName("Source Item Name")]
        public String source_Item_Name { get; set; }

        [DisplayName("Destination URL")]
        public String destination_URL { get; set; }

        [DisplayName("Destination Item Name")]
        public string destination_Item_Name { get; set; }

        [DisplayName("Item Type")]
        public String item_Type { get; set; }

        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }

        [DisplayName("Performed By")]
        public String performed_By { get; set; }

        #endregion
    }
}
