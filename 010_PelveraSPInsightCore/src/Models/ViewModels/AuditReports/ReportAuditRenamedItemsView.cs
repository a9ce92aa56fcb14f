/*
 * Shows one rename audit entry: the list URL and name, the item's old and new names, when the
 * rename happened and who did it. The constructor assigns these six values unchanged from the data
 * row.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportAuditRenamedItemsView
    {
        public ReportAuditRenamedItemsView(ReportAuditRenamedItems AuditRenamedItem)
        {
            try
            {
                // A null row leaves all strings null and occurred at DateTime.MinValue.
                if (AuditRenamedItem != null)
                {
                    List_URL = AuditRenamedItem.List_URL;
                    list_Name = AuditRenamedItem.list_Name;
                    old_Name = AuditRenamedItem.old_Name;
                    new_Name = AuditRenamedItem.new_Name;
                    occurred = AuditRenamedItem.occurred;
                    performed_By = AuditRenamedItem.performed_By;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("List URL")]
        public string List_URL { get; set; }
        [DisplayName("List Name")]
        public string list_Name { get; set; }
        /// <summary>
        /// The labels for the two name columns read Old_Name and New_Name with underscores, since
        /// DisplayName supplies the text exactly as written.
        /// </summary>
        [DisplayName("Old_Name")]
        public string old_Name { get; set; }
        [DisplayName("New_Name")]
        public string new_Name { get; set; }
        [DisplayName("Occurred")]
        public DateTime occurred { get; set; }
        [DisplayName("Performed By")]
        public string performed_By { get; set; }
    }
}
