/*
 * Copies one ReportStaleLists row into a display object with seven labelled properties. Nothing is
 * derived, and a null row or a failing assignment leaves the remaining properties at their
 * defaults.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportStaleListsView
    {
        public ReportStaleListsView(ReportStaleLists staleList)
        {
           try
           {
               // A null staleList skips every assignment, so the view keeps null strings, zero
               // Size and default dates.
               if (staleList != null)
               {
                   this.List_URL = staleList.List_URL;
                   this.List_Name = staleList.List_Name;
                   this.Size = staleList.Size;
                   this.Created_By = staleList.Created_By;
                   this.Last_Modified_Date = staleList.Last_Modified_Date;
                   // Only the visit date is nullable. Last_Modified_Date is a plain DateTime and
                   // always has some value.
                   this.LastVisitedDate = staleList.LastVisitedDate;
                   this.LastVisitedBy = staleList.LastVisitedBy;

               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("List Url")]
        public string List_URL { get; set; }

        [DisplayName("List Name")]
        public string List_Name { get; set; }

        /// <summary>
        /// Size is shown as megabytes, but no conversion happens in this class.
        /// </summary>
        [DisplayName("Size (in MB)")]
        public double Size { get; set; }

        [DisplayName("Created By")]
        public string Created_By { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date { get; set; }

        [DisplayName("Last Visited Date")]
        public DateTime? LastVisitedDate { get; set; }

        [DisplayName("Last Visited By")]
        public string LastVisitedBy { get; set; }

    }
}
