/*
 * Flattened report row for one content type. It repeats the SiteContentType attributes but carries
 * SiteUrl, SiteCollectionUrl, SiteCollectionID and a JobId instead of a Web navigation property,
 * so each row stands alone without joins.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SiteContentTypeReport
    {
        /// <summary>
        /// uniqueId is the only key, so two rows with the same Id, SiteUrl and JobId are both kept.
        /// </summary>
        [Key]
            public int uniqueId { get; set; }
       
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteCollectionID { get; set; }
        /// <summary>
        /// JobId is the only numeric field besides the key, so filtering or grouping by job works
        /// on an integer while every other value is text.
        /// </summary>
        public Int32 JobId { get; set; }
        /// <summary>
        /// ColumnReferences is the one field SiteContentType lacks; everything else mirrors it name
        /// for name, so keeping the two classes in step means editing both.
        /// </summary>
        public string ColumnReferences { get; set; }
        public string Description { get; set; }
        public string DescriptionResource { get; set; }
        public string DisplayFormTemplateName { get; set; }
        public string DisplayFormUrl { get; set; }
        public string DocumentTemplate { get; set; }
        public string DocumentTemplateUrl { get; set; }
        public string EditFormTemplateName { get; set; }
        public string EditFormUrl { get; set; }
        public string EventReceivers { get; set; }
        public string FeatureId { get; set; }
        public string FieldLinksCount { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public string JSLink { get; set; }
        public string MobileDisplayFormUrl { get; set; }
        public string MobileEditFormUrl { get; set; }
        public string MobileNewFormUrl { get; set; }
        public string Name { get; set; }
        public string NameResource { get; set; }
        public string NewDocumentControl { get; set; }
        public string NewFormTemplateName { get; set; }
        public string NewFormUrl { get; set; }
        public string Parent { get; set; }
        public string ParentWeb { get; set; }
        public string ReadOnly { get; set; }
        public string RequireClientRenderingOnNew { get; set; }
        public string ResourceFolder { get; set; }
        public string Scope { get; set; }
        public string Sealed { get; set; }
        public string Version { get; set; }
        public string WorkflowAssociationsCount { get; set; }
  
      


    }
}
