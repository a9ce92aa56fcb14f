/*
 * Presents one recently modified item: the URL, the name, the modifier's user name and display
 * name, the modified date and the size. The constructor assigns the six values unchanged. The date
 * and size are non-nullable here, unlike in the deleted-items view, so a null row gives
 * DateTime.MinValue and 0.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportLastModifiedItemsView
    {
        public ReportLastModifiedItemsView(ReportLastModifiedItems LastModified)
        {
            try
            {
                if (LastModified != null)
                {
                    item_URL = LastModified.item_URL;
                    item_Name = LastModified.item_Name;
                    modified_By_UserName = LastModified.modified_By_UserName;
                    modified_By_Display_Name = LastModified.modified_By_Display_Name;
                    modified_Date = LastModified.modified_Date;
                    size = LastModified.size;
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
        [DisplayName("Modified By User Name")]
        public string modified_By_UserName { get; set; }
        [DisplayName("Modified By Display Name")]
        public string modified_By_Display_Name { get; set; }
        [DisplayName("Modified Date")]
        public DateTime modified_Date { get; set; }
        /// <summary>
        /// Labelled in megabytes, but no conversion happens here. The unit is whatever the source
        /// supplies.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double size { get; set; }
    }
}
