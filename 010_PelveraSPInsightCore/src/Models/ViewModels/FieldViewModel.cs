/*
 * Holds a labelled, all-string view of a column, built from either a list column or a site column
 * data model. Both constructors skip a null source and copy the same thirty-five values inside a
 * try block. Any exception is logged under a label naming the source type, and the values set
 * before the failure are kept. Description is declared, but neither constructor sets it. The two
 * static lists are shared by every instance and start as null.
 */
using Pelvera.SPInsight.Core.Models.DataModels;
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class FieldViewModel
    {
        /// <summary>
        /// A null field leaves every property null and logs nothing. Otherwise each value is copied
        /// straight across without conversion, so the view holds exactly what the data model
        /// supplied.
        /// </summary>
        public FieldViewModel(Pelvera.SPInsight.Core.Models.DataModels.ListColumn field)
        {
            try
            {
                if (field != null)
                {
                    // Name is copied first. If a later read throws, Name and the other properties
                    // already assigned keep their values, and the rest remain null.
                    this.Name = field.Name;
                    this.AllowDeletion = field.AllowDeletion;
                    this.CalloutMenu = field.CalloutMenu;
                    this.CalloutMenuAllowed = field.CalloutMenuAllowed;
                    this.CanBeDeleted = field.CanBeDeleted;
                    this.DefaultValue = field.DefaultValue;
                    this.DirectionOfReadingOrder = field.DirectionOfReadingOrder;
                    this.DisplayedInEditForm = field.DisplayedInEditForm;
                    this.DisplaySize = field.DisplaySize;
                    this.EnforceUniqueValues = field.EnforceUniqueValues;
                    this.EntityPropertyName = field.EntityPropertyName;
                    this.FieldCrawlBySearchEngine = field.FieldCrawlBySearchEngine;
                    this.FieldTypeDefinition = field.FieldTypeDefinition;
                    this.FieldValueType = field.FieldValueType;
                    this.FilterableNoRecurrence = field.FilterableNoRecurrence;
                    this.Group = field.Group;
                    this.Hidden = field.Hidden;
                    this.InternalName = field.InternalName;
                    this.IsDefaultListField = field.IsDefaultListField;
                    this.IsDerivedFromBaseType = field.IsDerivedFromBaseType;
                    this.IsFieldRequiredValue = field.IsFieldRequiredValue;
                    this.IsFilterable = field.IsFilterable;
                    this.IsHiddenThroughUserInterface = field.IsHiddenThroughUserInterface;
                    this.IsIndexable = field.IsIndexable;
                    this.IsIndexed = field.IsIndexed;
                    this.IsReadOnlyField = field.IsReadOnlyField;
                    this.IsReorderable = field.IsReorderable;
                    this.ListItemMenu = field.ListItemMenu;
                    this.ParentList = field.ParentList;
                    this.Scope = field.Scope;
                    this.Sortable = field.Sortable;
                    this.StaticName = field.StaticName;
                    this.Title = field.Title;
                    this.Type = field.Type;
                    this.Version = field.Version;
                }
            }
            catch (Exception ex)
            {
                // After logging as FieldViewModel(ListColumn), the constructor returns normally
                // with whatever was copied.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FieldViewModel", "FieldViewModel(ListColumn)", ex);
            }
        }

        /// <summary>
        /// This copies the same properties as the ListColumn overload, one for one, but from a
        /// SiteColumn. Keeping the two copy lists identical means both kinds of view expose the
        /// same values, so a newly added property must go into both constructors.
        /// </summary>
        public FieldViewModel(Pelvera.SPInsight.Core.Models.DataModels.SiteColumn field)
        {
            try
            {
                if (field != null)
                {
                    this.Name = field.Name;
                    this.AllowDeletion = field.AllowDeletion;
                    this.CalloutMenu = field.CalloutMenu;
                    this.CalloutMenuAllowed = field.CalloutMenuAllowed;
                    this.CanBeDeleted = field.CanBeDeleted;
                    this.DefaultValue = field.DefaultValue;
                    this.DirectionOfReadingOrder = field.DirectionOfReadingOrder;
                    this.DisplayedInEditForm = field.DisplayedInEditForm;
                    this.DisplaySize = field.DisplaySize;
                    this.EnforceUniqueValues = field.EnforceUniqueValues;
                    this.EntityPropertyName = field.EntityPropertyName;
                    this.FieldCrawlBySearchEngine = field.FieldCrawlBySearchEngine;
                    this.FieldTypeDefinition = field.FieldTypeDefinition;
                    this.FieldValueType = field.FieldValueType;
                    this.FilterableNoRecurrence = field.FilterableNoRecurrence;
                    this.Group = field.Group;
                    this.Hidden = field.Hidden;
                    this.InternalName = field.InternalName;
                    this.IsDefaultListField = field.IsDefaultListField;
                    this.IsDerivedFromBaseType = field.IsDerivedFromBaseType;
                    this.IsFieldRequiredValue = field.IsFieldRequiredValue;
                    this.IsFilterable = field.IsFilterable;
                    this.IsHiddenThroughUserInterface = field.IsHiddenThroughUserInterface;
                    this.IsIndexable = field.IsIndexable;
                    this.IsIndexed = field.IsIndexed;
                    this.IsReadOnlyField = field.IsReadOnlyField;
                    this.IsReorderable = field.IsReorderable;
                    this.ListItemMenu = field.ListItemMenu;
                    this.ParentList = field.ParentList;
                    this.Scope = field.Scope;
                    this.Sortable = field.Sortable;
                    this.StaticName = field.StaticName;
                    this.Title = field.Title;
                    this.Type = field.Type;
                    this.Version = field.Version;
                }
            }
            catch (Exception ex)
            {
                // Logging as FieldViewModel(SiteColumn) makes the log show which overload failed.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FieldViewModel", "FieldViewModel(SiteColumn)", ex);
            }
        }

        /// <summary>
        /// Every property is a string, so flags such as Hidden or Sortable are kept in whatever
        /// text form the data model provides.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Property-grid style views show the attribute text in place of the property name.
        /// Properties without an attribute, such as Group or Scope, show their own name.
        /// </summary>
        [System.ComponentModel.DisplayName("Internal name")]
        public string InternalName { get; set; }

        [System.ComponentModel.DisplayName("Allow deletion")]
        public string AllowDeletion { get; set; }

        [System.ComponentModel.DisplayName("Shows a link to the callout menu")]
        public string CalloutMenu { get; set; }

        [System.ComponentModel.DisplayName("Showing the callout menu is allowed")]
        public string CalloutMenuAllowed { get; set; }

        [System.ComponentModel.DisplayName("Can be deleted")]
        public string CanBeDeleted { get; set; }

        [System.ComponentModel.DisplayName("Displayed in edit form")]
        public string DisplayedInEditForm { get; set; }

        [System.ComponentModel.DisplayName("Hidden to UI")]
        public string IsHiddenThroughUserInterface { get; set; }

        [System.ComponentModel.DisplayName("Default list field")]
        public string IsDefaultListField { get; set; }

        [System.ComponentModel.DisplayName("Default value")]
        public string DefaultValue { get; set; }

        /// <summary>
        /// This property has no DisplayName attribute, and neither constructor assigns it, so views
        /// built by this class hold null here unless a caller sets it.
        /// </summary>
        public string Description { get; set; }

        [System.ComponentModel.DisplayName("Direction of reading order")]
        public string DirectionOfReadingOrder { get; set; }

        [System.ComponentModel.DisplayName("Display size")]
        public string DisplaySize { get; set; }

        [System.ComponentModel.DisplayName("Enforce uniqueness in column values")]
        public string EnforceUniqueValues { get; set; }

        [System.ComponentModel.DisplayName("Entity property name")]
        public string EntityPropertyName { get; set; }

        [System.ComponentModel.DisplayName("Field type definition")]
        public string FieldTypeDefinition { get; set; }

        [System.ComponentModel.DisplayName("Field value type")]
        public string FieldValueType { get; set; }

        public string Group { get; set; }

        [System.ComponentModel.DisplayName("Field can filtered")]
        public string IsFilterable { get; set; }

        [System.ComponentModel.DisplayName("Filterable no recurrence")]
        public string FilterableNoRecurrence { get; set; }

        [System.ComponentModel.DisplayName("Is derived from base field type")]
        public string IsDerivedFromBaseType { get; set; }

        /// <summary>
        /// This is labelled "Is Hidden", while IsHiddenThroughUserInterface is labelled "Hidden to
        /// UI". The two are separate values, each copied from its own property of the source.
        /// </summary>
        [System.ComponentModel.DisplayName("Is Hidden")]
        public string Hidden { get; set; }

        [System.ComponentModel.DisplayName("Is indexable")]
        public string IsIndexable { get; set; }

        [System.ComponentModel.DisplayName("Is indexed")]
        public string IsIndexed { get; set; }

        [System.ComponentModel.DisplayName("List item menu")]
        public string ListItemMenu { get; set; }

        [System.ComponentModel.DisplayName("Field crawl by search engine")]
        public string FieldCrawlBySearchEngine { get; set; }

        [System.ComponentModel.DisplayName("Parent list")]
        public string ParentList { get; set; }

        [System.ComponentModel.DisplayName("Is ReadOnly field")]
        public string IsReadOnlyField { get; set; }

        [System.ComponentModel.DisplayName("Is Reorderable")]
        public string IsReorderable { get; set; }

        [System.ComponentModel.DisplayName("Is field required value")]
        public string IsFieldRequiredValue { get; set; }

        public string Scope { get; set; }

        public string Sortable { get; set; }

        public string StaticName { get; set; }

        public string Title { get; set; }

        public string Type { get; set; }

        public string Version { get; set; }

        /// <summary>
        /// Static, so a single list is shared by every FieldViewModel. It starts as null and keeps
        /// any assigned value for the life of the process until it is reassigned.
        /// </summary>
        public static List<string> listSelectedProperties;

        /// <summary>
        /// Also static, and independent of listSelectedProperties: assigning one list does not
        /// change the other.
        /// </summary>
        public static List<string> siteSelectedProperties;
    }
}
