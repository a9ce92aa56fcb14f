/*
 * Wraps one restored-item audit row for display: the item URL, type and name, when it was restored
 * and by whom. The constructor assigns the five values unchanged. It has the same shape as the
 * item-action view, minus the action column.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditRestoredItemsView
    {
        public ReportAuditRestoredItemsView(ReportAuditRestoredItems AuditRestoredItem)
        {
            try
            {
                // Null input leaves the strings null and occurred at DateTime.MinValue.
                if (AuditRestoredItem != null)
                {
                    item_URL = AuditRestoredItem.item_URL;
                    item_Type = AuditRestoredItem.item_Type;
                    item_Name = AuditRestoredItem.item_Name;
                    occurred = AuditRestoredItem.occurred;
                    performed_By = AuditRestoredItem.performed_By;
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
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
