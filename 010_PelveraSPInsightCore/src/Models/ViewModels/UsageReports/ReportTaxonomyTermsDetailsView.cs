/*
 * Presents one ReportTaxonomyTermsDetails row as six labelled string properties. Unlike the other
 * report views, it also has a parameterless constructor, so an instance can be built empty and
 * filled in afterwards.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
   public class ReportTaxonomyTermsDetailsView
    {
       /// <summary>
       /// Leaves all six properties null. Callers that use this constructor must set the properties
       /// themselves.
       /// </summary>
       public ReportTaxonomyTermsDetailsView()
       {

       }
       public ReportTaxonomyTermsDetailsView(ReportTaxonomyTermsDetails taxTerm)
        {
           try
           {
               // A null taxTerm skips the copy, which gives the same all-null state as the
               // parameterless constructor.
               if (taxTerm != null)
               {
                   this.URL = taxTerm.URL;
                   this.Title = taxTerm.Title;
                   this.Content_Type = taxTerm.Content_Type;
                   this.List_URL = taxTerm.List_URL;
                   this.Column_Name = taxTerm.Column_Name;
                   // Term_ID is kept as a string, not parsed, so it is shown exactly as the data
                   // model holds it.
                   this.Term_ID = taxTerm.Term_ID;
               }
           }
           catch (Exception ex)
           {
           }

        }

        [DisplayName("URL")]
        public string URL { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Content Type")]
        public string Content_Type { get; set; }

        [DisplayName("List URL")]
        public string List_URL { get; set; }

        [DisplayName("Column Name")]
        public string Column_Name { get; set; }

        [DisplayName("Term ID")]
        public string Term_ID { get; set; }

    }
}
