/*
 * Records one content type definition attached to a Web. Its form URLs, template names, counts and
 * flags are all held as strings, under a single integer primary key.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SiteContentType
    {
        /// <summary>
        /// uniqueId is the key; the text Id is stored as given and is not unique in this table.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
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
        /// <summary>
        /// FieldLinksCount and WorkflowAssociationsCount are text counts, so totals need parsing
        /// and text sorting puts "12" before "3".
        /// </summary>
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
        /// <summary>
        /// Parent and ParentWeb hold text, not references; the only typed link to another entity is
        /// the Web navigation property.
        /// </summary>
        public string Parent { get; set; }
        public string ParentWeb { get; set; }
        public string ReadOnly { get; set; }
        public string RequireClientRenderingOnNew { get; set; }
        public string ResourceFolder { get; set; }
        public string Scope { get; set; }
        public string Sealed { get; set; }
        public string Version { get; set; }
        public string WorkflowAssociationsCount { get; set; }

        /// <summary>
        /// Virtual so a proxy can override it to load the owning Web; when none is assigned or
        /// loaded it reads as null.
        /// </summary>
        public virtual Web Web { get; set; }
    }
}
