/*
 * Copies one ReportTaxonomyTermsUtilization row into seven labelled properties describing a term's
 * store, group, set, identity, path and usage count. A null row leaves them all at their defaults.
 */
using System;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportTaxonomyTermsUtilizationView
    {
        public ReportTaxonomyTermsUtilizationView(ReportTaxonomyTermsUtilization taxTerm)
        {
           try
           {
               if (taxTerm != null)
               {
                   this.Term_Store = taxTerm.Term_Store;

                   this.Group = taxTerm.Group;

                   this.Term_Set = taxTerm.Term_Set;

                   this.Term_ID = taxTerm.Term_ID;
                   this.Term = taxTerm.Term;
                   this.Term_Path = taxTerm.Term_Path;
                   // The count is a nullable double, so a term with no recorded usage can show as
                   // empty rather than zero.
                   this.Term_Usage_Count = taxTerm.Term_Usage_Count;
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("Term Store")]
        public string Term_Store { get; set; }

        [DisplayName("Group")]
        public string Group { get; set; }

        [DisplayName("Term Set")]
        public string Term_Set { get; set; }

        [DisplayName("Term")]
        public string Term { get; set; }

        [DisplayName("Term ID")]
        public string Term_ID { get; set; }

        [DisplayName("Term Path")]
        public string Term_Path { get; set; }

        [DisplayName("Term Usage Count")]
        public Nullable<double> Term_Usage_Count { get; set; }

    }
}
