/*
 * Carries one audited item action into a labelled view: the item's URL, type and name, the action
 * text, when it happened and who did it. The constructor assigns each value from the same-named
 * member of the data row without change. Unlike the web-level audit views, it is keyed by the item
 * URL, labelled "List Item Url".
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditItemActionsView
    {
        public ReportAuditItemActionsView(ReportAuditItemActions auditItemAction)
        {
            try
            {
                // Skipped for a null row, which leaves null strings and DateTime.MinValue.
                if (auditItemAction != null)
                {
                    item_URL = auditItemAction.item_URL;
                    item_Type = auditItemAction.item_Type;
                    item_Name = auditItemAction.item_Name;
                    action = auditItemAction.action;
                    occurred = auditItemAction.occurred;
                    performed_By = auditItemAction.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("List Item Url")]
        public string item_URL { get; set; }
        [DisplayName("Item Type")]
        public string item_Type { get; set; }
        [DisplayName("Item Name")]
        public string item_Name { get; set; }
        [DisplayName("Action")]
        public string action { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
