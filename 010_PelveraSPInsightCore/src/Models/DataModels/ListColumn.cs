using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A field (column) of a scanned list.
    /// </summary>
    public partial class ListColumn
    {
        [Key]
        public int uniqueId { get; set; }
        public string AllowDeletion { get; set; }
        public string CalloutMenu { get; set; }
        public string CalloutMenuAllowed { get; set; }
        public string CanBeDeleted { get; set; }
        public string DefaultValue { get; set; }
        public string Description { get; set; }
        public string DirectionOfReadingOrder { get; set; }
        public string DisplayedInEditForm { get; set; }
        public string DisplaySize { get; set; }
        public string EnforceUniqueValues { get; set; }
        public string EntityPropertyName { get; set; }
        public string FieldCrawlBySearchEngine { get; set; }
        public string FieldTypeDefinition { get; set; }
        public string FieldValueType { get; set; }
        public string FilterableNoRecurrence { get; set; }
        public string Group { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public string InternalName { get; set; }
        public string IsDefaultListField { get; set; }
        public string IsDerivedFromBaseType { get; set; }
        public string IsFieldRequiredValue { get; set; }
        public string IsFilterable { get; set; }
        public string IsHiddenThroughUserInterface { get; set; }
        public string IsIndexable { get; set; }
        public string IsIndexed { get; set; }
        public string IsReadOnlyField { get; set; }
        public string IsReorderable { get; set; }
        public int JobId { get; set; }
        public string ListItemMenu { get; set; }
        public string Name { get; set; }
        public string ParentList { get; set; }
        public string Scope { get; set; }
        public string SiteCollectionID { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteUrl { get; set; }
        public string Sortable { get; set; }
        public string StaticName { get; set; }
        public string Title { get; set; }
        public string Type { get; set; }
        public string Version { get; set; }

        public virtual List List { get; set; }
    }
}
