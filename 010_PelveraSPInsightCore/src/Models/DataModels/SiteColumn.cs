/*
 * Stores one column (field) definition found on a web, tagged with a JobId. Every attribute, even
 * yes/no flags and sizes, is kept as text, and the owning Web is reachable through a navigation
 * property.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SiteColumn
    {
        /// <summary>
        /// uniqueId is the primary key; Id, InternalName and StaticName are plain text columns, so
        /// the same field can appear in many rows, for example once per JobId or per web.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        /// <summary>
        /// No other column separates one job's rows from another's, so narrowing results to a
        /// single job needs this value.
        /// </summary>
        public int JobId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        /// <summary>
        /// SiteCollectionID is a string here, unlike the Guid values in SiteCollectionSolution and
        /// SiteFeature, so joining against those needs a conversion and a matching text format.
        /// </summary>
        public string SiteCollectionID { get; set; }
        public string Name { get; set; }
        public string InternalName { get; set; }
        /// <summary>
        /// Flag-like values such as AllowDeletion and Hidden are strings, so any text can be
        /// stored; nothing here limits them to two values.
        /// </summary>
        public string AllowDeletion { get; set; }
        public string CalloutMenu { get; set; }
        public string CalloutMenuAllowed { get; set; }
        public string CanBeDeleted { get; set; }
        public string DisplayedInEditForm { get; set; }
        public string IsHiddenThroughUserInterface { get; set; }
        public string IsDefaultListField { get; set; }
        public string DefaultValue { get; set; }
        public string Description { get; set; }
        public string DirectionOfReadingOrder { get; set; }
        public string DisplaySize { get; set; }
        public string EnforceUniqueValues { get; set; }
        public string EntityPropertyName { get; set; }
        public string FieldTypeDefinition { get; set; }
        public string FieldValueType { get; set; }
        public string Group { get; set; }
        public string IsFilterable { get; set; }
        public string FilterableNoRecurrence { get; set; }
        public string IsDerivedFromBaseType { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public string IsIndexable { get; set; }
        public string IsIndexed { get; set; }
        public string ListItemMenu { get; set; }
        public string FieldCrawlBySearchEngine { get; set; }
        public string ParentList { get; set; }
        public string IsReadOnlyField { get; set; }
        public string IsReorderable { get; set; }
        public string IsFieldRequiredValue { get; set; }
        public string Scope { get; set; }
        public string Sortable { get; set; }
        public string StaticName { get; set; }
        public string Title { get; set; }
        public string Type { get; set; }
        public string Version { get; set; }

        /// <summary>
        /// Virtual so a proxy subclass can override it, which object mappers use to load the
        /// related Web on demand; it reads as null when no Web was assigned or loaded.
        /// </summary>
        public virtual Web Web { get; set; }
    }
}
