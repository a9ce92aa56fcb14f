/*
 * Copies one ReportVersionHistory row into a display object with eleven labelled properties. These
 * cover an item's URL and version count, and for one version its creator, editor, dates and size,
 * plus one changed field and value. Nothing is computed, and a null row leaves every property at
 * its default.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportVersionHistoryView
    {
        public ReportVersionHistoryView(ReportVersionHistory versionHist)
        {
           try
           {
               // On null input, the counts and Version_ID stay 0, the dates keep their defaults,
               // and Size and the strings stay null.
               if (versionHist != null)
               {
                   this.Item_URL = versionHist.Item_URL;

                   this.Latest_Version = versionHist.Latest_Version;

                   this.Number_Of_Versions = versionHist.Number_Of_Versions;
                   this.Created_By = versionHist.Created_By;
                   this.Created_Date = versionHist.Created_Date;
                   // Version_ID is a double, while Latest_Version is a string, so the two can be
                   // formatted differently when shown.
                   this.Version_ID = versionHist.Version_ID;
                   this.Modified_By = versionHist.Modified_By;
                   this.Modified_Date = versionHist.Modified_Date;
                   // Size is nullable and labelled in MB. A missing size stays null and is not
                   // turned into zero.
                   this.Size = versionHist.Size;
                   // Each view carries a single changed field and its value. A version that
                   // changes several fields needs several rows.
                   this.Changed_Field = versionHist.Changed_Field;
                    this.Changed_Value = versionHist.Changed_Value;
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

        [DisplayName("Size (in MB)")]
        public Nullable<double> Size { get; set; }

        [DisplayName("Changed Field")]
        public string Changed_Field { get; set; }

        [DisplayName("Changed Value")]
        public string Changed_Value { get; set; }

    }
}
