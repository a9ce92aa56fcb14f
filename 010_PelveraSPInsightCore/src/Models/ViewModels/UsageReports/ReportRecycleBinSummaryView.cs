/*
 * Two display forms of the same recycle-bin record. ReportRecycleBinSummaryView copies all fifteen
 * fields, including item-level, deleter and creator details. RecycleBinSummaryView2007 keeps six,
 * reading the record's deleted date, deleter and size as its last-deletion and total-size columns.
 * Both constructors copy values unchanged, skip the copy on a null record, and discard any
 * exception raised during it, so a partly filled view keeps whatever was assigned first.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportRecycleBinSummaryView
    {
        public ReportRecycleBinSummaryView(ReportRecycleBinSummary recycleBin)
        {
            try
            {
                // A null record leaves strings null, Number_Of_Items at 0, Size at 0.0 and
                // Deleted_Date null.
                if (recycleBin != null)
                {
                    this.Web_URL = recycleBin.Web_URL;
                    this.Web_Title = recycleBin.Web_Title;
                    // The count is taken from the record as is; this view does not derive it from
                    // the item fields beside it.
                    this.Number_Of_Items = recycleBin.Number_Of_Items;
                    this.Item_Id = recycleBin.Item_Id;
                    this.Item_Name = recycleBin.Item_Name;
                    this.Item_Type = recycleBin.Item_Type;
                    this.Original_Location = recycleBin.Original_Location;
                    this.Deleted_Date = recycleBin.Deleted_Date;
                    this.Deleted_By = recycleBin.Deleted_By;
                    this.Deleted_By_ID = recycleBin.Deleted_By_ID;
                    this.Deleted_By_Email = recycleBin.Deleted_By_Email;
                    this.Created_By = recycleBin.Created_By;
                    this.Created_By_ID = recycleBin.Created_By_ID;
                    this.Created_By_Email = recycleBin.Created_By_Email;
                    this.Size = recycleBin.Size;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Number Of Items")]
        public int Number_Of_Items { get; set; }

        /// <summary>
        /// Item_Id is kept as text and labelled plainly "ID".
        /// </summary>
        [DisplayName("ID")]
        public string Item_Id { get; set; }

        [DisplayName("Item Name")]
        public string Item_Name { get; set; }

        [DisplayName("Item Type")]
        public string Item_Type { get; set; }

        [DisplayName("Original Location")]
        public string Original_Location { get; set; }

        /// <summary>
        /// Nullable, so a record without a deletion date leaves this null rather than
        /// DateTime.MinValue.
        /// </summary>
        [DisplayName("Deleted Date")]
        public DateTime? Deleted_Date { get; set; }

        [DisplayName("Deleted By")]
        public string Deleted_By { get; set; }

        [DisplayName("Deleted By ID")]
        public string Deleted_By_ID { get; set; }

        [DisplayName("Deleted By Email")]
        public string Deleted_By_Email { get; set; }

        [DisplayName("Created By")]
        public string Created_By { get; set; }

        [DisplayName("Created By ID")]
        public string Created_By_ID { get; set; }

        [DisplayName("Created By Email")]
        public string Created_By_Email { get; set; }

        /// <summary>
        /// Size is copied with no unit conversion, and its label names no unit.
        /// </summary>
        [DisplayName("Size")]
        public Double Size { get; set; }
    }

    /// <summary>
    /// Takes the same ReportRecycleBinSummary type as the fuller view, so either view can be built
    /// from one record.
    /// </summary>
    public class RecycleBinSummaryView2007
       
    {
        public RecycleBinSummaryView2007(ReportRecycleBinSummary recycleBin)
        {
            try
            {
                // Same null guard as the fuller view: a null record gives null strings, zero count
                // and size, and a null date.
                if (recycleBin != null)
                {
                    this.Web_URL = recycleBin.Web_URL;
                    this.Web_Title = recycleBin.Web_Title;
                    this.Number_Of_Items = recycleBin.Number_Of_Items;                             
                    // Last_Item_Deleted_Date, Last_Item_Deleted_By and Total_Size are filled from
                    // the record's Deleted_Date, Deleted_By and Size. No aggregation happens here,
                    // so these columns show a last-item or total value only if the record already
                    // holds one.
                    this.Last_Item_Deleted_Date = recycleBin.Deleted_Date;                  
                    this.Last_Item_Deleted_By = recycleBin.Deleted_By;                   
                    this.Total_Size = recycleBin.Size;
                }
            }catch(Exception ex) { }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        /// <summary>
        /// The label reads "Number of Items", with a lowercase "of", unlike "Number Of Items" in
        /// the fuller view.
        /// </summary>
        [DisplayName("Number of Items")]
        public int Number_Of_Items { get; set; }

        [DisplayName("Last Item Deleted Date")]
        public DateTime? Last_Item_Deleted_Date { get; set; }

        [DisplayName("Last Item Deleted By")]
        public string Last_Item_Deleted_By { get; set; }

        [DisplayName("Total Size")]
        public Double Total_Size { get; set; }
    }
}
