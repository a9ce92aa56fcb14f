/*
 * Holds one managed-metadata row: a web application, its service applications, a term group, a
 * term set and a first-level term, all as strings. The constructor copies the five values
 * unchanged from the data record. A null record skips the copy, and any exception during it is
 * discarded.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportManagedMetadataCollectionView
    {
        public ReportManagedMetadataCollectionView(ReportManagedMetadataCollection managedMeta)
        {
            try
            {
                // With a null record every property stays null.
                if (managedMeta != null)
                {
                    this.Web_Application = managedMeta.Web_Application;
                    this.Available_Service_Applications = managedMeta.Available_Service_Applications;
                    this.Group = managedMeta.Group;
                    this.Term_Set = managedMeta.Term_Set;
                    this.Term_Level1 = managedMeta.Term_Level1;
                }
            }catch(Exception ex)
            {
            }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Service Applications")]
        public string Available_Service_Applications { get; set; }

        [DisplayName("Group")]
        public string Group { get; set; }

        [DisplayName("Term Set")]
        public string Term_Set { get; set; }

        /// <summary>
        /// Only the first term level is carried, shown under the label "TermLevel 1".
        /// </summary>
        [DisplayName("TermLevel 1")]
        public string Term_Level1 { get; set; }
    }
}
