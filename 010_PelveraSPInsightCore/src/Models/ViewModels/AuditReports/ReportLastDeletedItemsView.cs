/*
 * Presents one recently deleted item: who deleted, created and last modified it and when, plus its
 * size. The constructor assigns the ten values unchanged from the data row. Unlike the other views
 * here, all dates and the size are nullable. A missing date or size therefore stays null instead
 * of becoming DateTime.MinValue or 0.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportLastDeletedItemsView
    {
        public ReportLastDeletedItemsView(ReportLastDeletedItems LastDeleted)
        {
            try
            {
                // With a null row nothing is assigned, so every property reads null, including the
                // nullable dates and size.
                if (LastDeleted != null)
                {
                    item_URL = LastDeleted.item_URL;
                    item_Name = LastDeleted.item_Name;
                    // The deleting user is held twice, as a user name and as a display name, each
                    // taken from its own source member.
                    deleted_By_UserName = LastDeleted.deleted_By_UserName;
                    deleted_By_Display_Name = LastDeleted.deleted_By_Display_Name;
                    deleted_Date = LastDeleted.deleted_Date;
                    created_By_UserName = LastDeleted.created_By_UserName;
                    created_Date = LastDeleted.created_Date;
                    last_Modified_By_UserName = LastDeleted.last_Modified_By_UserName;
                    last_Modified_Date = LastDeleted.last_Modified_Date;
                    size = LastDeleted.size;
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
        [DisplayName("Deleted By User Name")]
        public string deleted_By_UserName { get; set; }
        [DisplayName("Deleted By Display Name")]
        public string deleted_By_Display_Name { get; set; }
        [DisplayName("Deleted Date")]
        public Nullable<DateTime> deleted_Date { get; set; }
        [DisplayName("Created By User Name")]
        public string created_By_UserName { get; set; }
        [DisplayName("Created Date")]
        public Nullable<DateTime> created_Date { get; set; }
        [DisplayName("Last Modified By User Name")]
        public string last_Modified_By_UserName { get; set; }
        [DisplayName("Last Modified Date")]
        public Nullable<DateTime> last_Modified_Date { get; set; }
        /// <summary>
        /// Labelled in megabytes. The value is assigned as given, with no unit conversion in this
        /// class.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public Nullable<double> size { get; set; }
    }
}
