/*
 * Builds the display row for one visited item. It pairs the item's URL, type and name and the
 * visit time with details about the visitor: the performed-by value, display name, full name,
 * designation and company name. The constructor assigns all nine values from the data row without
 * lookup or formatting, so the person details are only as complete as the source record.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditVisitedItemsView
    {
        public ReportAuditVisitedItemsView(ReportAuditVisitedItems AuditVisitedItem)
        {
            try
            {
                // With a null row nothing is assigned, which leaves null strings and occurred at
                // DateTime.MinValue.
                if (AuditVisitedItem != null)
                {
                    item_URL = AuditVisitedItem.item_URL;
                    item_Type = AuditVisitedItem.item_Type;
                    item_Name = AuditVisitedItem.item_Name;
                    occurred = AuditVisitedItem.occurred;
                    performed_By = AuditVisitedItem.performed_By;
                    display_Name = AuditVisitedItem.display_Name;
                    full_Name = AuditVisitedItem.full_Name;
                    designation = AuditVisitedItem.designation;
                    company_Name = AuditVisitedItem.company_Name;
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
        /// <summary>
        /// performed_By and the four person columns after it come from separate source members.
        /// Each is set independently and can be filled or empty on its own.
        /// </summary>
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
        [DisplayName("Display Name")]
        public string display_Name { get; set; }
        [DisplayName("Full Name")]
        public string full_Name { get; set; }
        [DisplayName("Designation")]
        public string designation { get; set; }
        [DisplayName("Company Name")]
        public string company_Name { get; set; }
    }
}
