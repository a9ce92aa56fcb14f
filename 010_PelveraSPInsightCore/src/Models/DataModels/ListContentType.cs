using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A content type attached to a scanned list.
    /// </summary>
    public partial class ListContentType
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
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

        public virtual List List { get; set; }
    }
}
