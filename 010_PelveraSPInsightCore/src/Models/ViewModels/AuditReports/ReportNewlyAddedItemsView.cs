/*
 * Presents one newly added item: the URL, the name, the creator's user name and display name, the
 * creation date and the size. The constructor assigns these six values unchanged from the data
 * row. It has the same shape as the last-modified view but is keyed on creation.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;


namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportNewlyAddedItemsView
    {
        public ReportNewlyAddedItemsView(ReportNewlyAddedItems NewlyAdded)
        {
            try
            {
                // A null row leaves the strings null, created_Date at DateTime.MinValue and size
                // at 0.
                if (NewlyAdded != null)
                {
                    item_URL = NewlyAdded.item_URL;
                    item_Name = NewlyAdded.item_Name;
                    created_By_UserName = NewlyAdded.created_By_UserName;
                    created_By_Display_Name = NewlyAdded.created_By_Display_Name;
                    created_Date = NewlyAdded.created_Date;
                    size = NewlyAdded.size;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("List Item Url")]
        public string item_URL { get; set; }
        [DisplayName("Item Name")]
        public string item_Name { get; set; }
        [DisplayName("Created By User Name")]
        public string created_By_UserName { get; set; }
        [DisplayName("Created By Display Name")]
        public string created_By_Display_Name { get; set; }
        [DisplayName("Created Date")]
        public DateTime created_Date { get; set; }
        /// <summary>
        /// The unit appears only in the label. The double is assigned without conversion.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double size { get; set; }

    }
}
