/*
 * Builds a reduced display row for a copy event from the same ReportAuditCopiedItems model as the
 * full copied-items view. It keeps the source URL, destination URL, destination item name, item
 * type, time and user, and drops the source item name. A null record leaves defaults, and any
 * exception in the copy is ignored without logging.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditCopiedItemsView2007
    {
        /// <summary>
        /// Constructor of the ReportAuditCopiedItemsView2007 object.
        /// </summary>
        /// <param name="auditCopied">AuditCopiedItems DataModels.</param>
        public ReportAuditCopiedItemsView2007(ReportAuditCopiedItems auditCopied)
        {
            try
            {
                if (auditCopied != null)
                {
                    source_URL = auditCopied.source_URL;
                    destination_URL = auditCopied.destination_URL;
                    destination_Item_Name = auditCopied.destination_Item_Name;
                    Item_Type = auditCopied.item_Type;
                    occurred = auditCopied.occurred;
                    performed_By = auditCopied.performed_By;
                }
            }
            catch (Exception ex)
            {
            }
        }

        #region Properties

        [DisplayName("Source URL")]
        public String source_URL { get; set; }

        [DisplayName("Destination URL")]
        public String destination_URL { get; set; }

        /// <summary>
        /// The destination item's name is captioned simply "Item Name", since this row has no
        /// separate source name.
        /// </summary>
        [DisplayName("Item Name")]
        public string destination_Item_Name { get; set; }

        [DisplayName("Item Type")]
        public String Item_Type { get; set; }

        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }

        [DisplayName("Performed By")]
        public String performed_By { get; set; }

        #endregion
    }
}
