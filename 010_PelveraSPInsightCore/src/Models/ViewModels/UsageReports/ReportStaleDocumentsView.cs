/*
 * Turns one ReportStaleDocuments row into a display object with nine labelled properties, copied
 * as is. The last-visited fields are nullable while the last-modified date is not, so a document
 * that was never visited can show an empty visit date.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportStaleDocumentsView
    {
        public ReportStaleDocumentsView(ReportStaleDocuments staleDoc)
        {
           try
           {
               // With a null row nothing is assigned. Strings stay null, Size stays 0 and
               // Last_Modified_Date keeps its default.
               if (staleDoc != null)
               {
                   this.Item_URL = staleDoc.Item_URL;
                   this.Item_Name = staleDoc.Item_Name;
                   this.Content_Type = staleDoc.Content_Type;
                   this.Size = staleDoc.Size;
                   this.Created_By = staleDoc.Created_By;
                   this.Modified_By = staleDoc.Modified_By;
                   this.Last_Modified_Date = staleDoc.Last_Modified_Date;
                   // LastVisitedDate is passed through as DateTime?, and a null means no recorded
                   // visit. LastVisitedBy can likewise be null.
                   this.LastVisitedDate = staleDoc.LastVisitedDate;
                   this.LastVisitedBy = staleDoc.LastVisitedBy;
                   
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Item Url")]
        public string Item_URL { get; set; }

        [DisplayName("Item Name")]
        public string Item_Name { get; set; }

        [DisplayName("Content Type")]
        public string Content_Type { get; set; }

        /// <summary>
        /// The "(in MB)" label describes the unit expected from the data model. Size is not
        /// converted here.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double Size { get; set; }

        [DisplayName("Created By")]
        public string Created_By { get; set; }

        [DisplayName("Modified By")]
        public string Modified_By { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date { get; set; }

        [DisplayName("Last Visited Date")]
        public DateTime? LastVisitedDate { get; set; }

        [DisplayName("Last Visited By")]
        public string LastVisitedBy { get; set; }

    }
}
