/*
 * Builds a reduced display object from the same ReportVersionHistory data model that
 * ReportVersionHistoryView uses. It copies nine of its fields and leaves out the changed-field and
 * changed-value columns. A null row or an exception during the copy leaves unassigned properties
 * at their defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class VersionHistoryView2007
    {
        /// <summary>
        /// Takes a ReportVersionHistory, so both version-history views can be built from the same
        /// rows. They differ only in which columns they expose and in the Size label.
        /// </summary>
        public VersionHistoryView2007(ReportVersionHistory versionHist)
        {
           try
           {
               if (versionHist != null)
               {
                   this.Item_URL = versionHist.Item_URL;

                   this.Latest_Version = versionHist.Latest_Version;

                   this.Number_Of_Versions = versionHist.Number_Of_Versions;
                   this.Created_By = versionHist.Created_By;
                   this.Created_Date = versionHist.Created_Date;
                   this.Version_ID = versionHist.Version_ID;
                   this.Modified_By = versionHist.Modified_By;
                   this.Modified_Date = versionHist.Modified_Date;
                   // Size stays nullable, so a version without a recorded size is shown as empty
                   // rather than zero.
                   this.Size = versionHist.Size;
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Item Url")]
        public string Item_URL { get; set; }

        [DisplayName("Latest Version")]
        public string Latest_Version { get; set; }

        [DisplayName("Number of Versions")]
        public int Number_Of_Versions { get; set; }

        [DisplayName("Created By")]
        public string Created_By { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Version ID")]
        public double Version_ID { get; set; }

        [DisplayName("Modified By")]
        public string Modified_By { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }

        /// <summary>
        /// Unlike ReportVersionHistoryView, this label names no unit, even though the same source
        /// value is copied.
        /// </summary>
        [DisplayName("Size")]
        public Nullable<double> Size { get; set; }

    }
}
