/*
 * Copies one ReportStaleSites row into a display object with eight labelled properties. Values
 * pass through unchanged, and a null row, or an exception during the copy, leaves unassigned
 * properties at their defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportStaleSitesView
    {
        public ReportStaleSitesView(ReportStaleSites staleSite)
        {
           try
           {
               // With no row, Created_Date and Last_Modified_Date keep their default DateTime
               // values and LastVisitedDate stays null.
               if (staleSite != null)
               {
                   this.Web_URL = staleSite.Web_URL;
                   this.Web_Title = staleSite.Web_Title;
                   this.Size = staleSite.Size;
                   this.Created_Date = staleSite.Created_Date;                   
                   // created_By keeps the lower-case spelling of the data model member, but its
                   // DisplayName still reads "Created By".
                   this.created_By = staleSite.created_By;
                   this.Last_Modified_Date = staleSite.Last_Modified_Date;
                   // LastVisitedDate is nullable, so a site with no recorded visit carries null
                   // rather than a date.
                   this.LastVisitedDate = staleSite.LastVisitedDate;
                   this.LastVisitedBy = staleSite.LastVisitedBy;

               }
           }
           catch (Exception ex)
           {
           }
        }

        [DisplayName("Web Url")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Size (in MB)")]
        public double Size { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Created By")]
        public string created_By { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date { get; set; }

        [DisplayName("Last Visited Date")]
        public DateTime? LastVisitedDate { get; set; }

        [DisplayName("Last Visited By")]
        public string LastVisitedBy { get; set; }

    }
}
