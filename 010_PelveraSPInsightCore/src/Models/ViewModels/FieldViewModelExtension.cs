/*
 * Compares two FieldViewModel instances property by property and returns a list of readable
 * labels, one for each property whose values differ. GetDifference picks which properties to
 * compare from two static selection lists on FieldViewModel: listSelectedProperties wins when it
 * is set, otherwise siteSelectedProperties is used, and only when both are null is every property
 * compared. GetLiveDifference ignores that shared state and always runs the full comparison. Both
 * methods check the properties in the same fixed order and append labels in that order, so the
 * output sequence does not depend on how a selection list is ordered.
 */
using System.Collections.Generic;
using System.Linq;


namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Static holder for the comparison extension methods, called as
    /// origin.GetDifference(destination) on any FieldViewModel; it keeps no state of its own and
    /// reads only FieldViewModel's static selection lists.
    /// </summary>
    public static class FieldViewModelExtension
    {
        /// <summary>
        /// Delegate type for a callback that takes a single FieldViewModel as its source argument
        /// and returns nothing.
        /// </summary>
        public delegate void FieldViewModelExtensionCallback(FieldViewModel FieldSource);        

        /// <summary>
        /// Returns the labels of the properties that differ between FieldOrigin and
        /// FieldDestination, limited by whichever static selection list is active when it is
        /// called. Because the selection lives in static members of FieldViewModel, the same two
        /// fields can give different results depending on what was last assigned there, so set or
        /// clear those lists before calling. Each call returns a new list, never null; an empty
        /// list means no compared property differs.
        /// </summary>
        public static List<string> GetDifference(this FieldViewModel FieldOrigin, FieldViewModel FieldDestination)
        {
            // Labels are collected in check order. Each property is tested once per call, so a
            // label appears at most once even if its property name is listed twice in a selection
            // list.
            List<string> differences = new List<string>();

            // The list-level selection takes precedence: when listSelectedProperties is non-null,
            // siteSelectedProperties is not consulted, even if it is also set. For example, with
            // listSelectedProperties holding "Title" and siteSelectedProperties holding "Hidden",
            // only Title is compared. A non-null but empty list compares nothing and returns an
            // empty result rather than falling back to the site list or to the full comparison.
            if (FieldViewModel.listSelectedProperties != null)
            {
                // Each check first asks whether the property name itself (here "AllowDeletion") is
                // in the selection and only then compares values. Because && short-circuits, an
                // unselected property is never read, so a null FieldOrigin or FieldDestination
                // throws only once a selected property is reached. Entries must match property
                // names, not the labels added below: a selection holding "Allow deletion" matches
                // nothing.
                if (FieldViewModel.listSelectedProperties.Contains("AllowDeletion") && FieldOrigin.AllowDeletion != FieldDestination.AllowDeletion)
                {
                    // The text added is a display label, not the property name, so code that
                    // inspects the result must match on these label strings.
                    differences.Add("Allow deletion");
                }
                if (FieldViewModel.listSelectedProperties.Contains("CalloutMenu") && FieldOrigin.CalloutMenu != FieldDestination.CalloutMenu)
                {
                    // CalloutMenu and CalloutMenuAllowed are separate properties with separate
                    // labels; selecting one does not bring the other into the comparison.
                    differences.Add("Shows a link to the callout menu");
                }
                if (FieldViewModel.listSelectedProperties.Contains("CalloutMenuAllowed") && FieldOrigin.CalloutMenuAllowed != FieldDestination.CalloutMenuAllowed)
                {
                    differences.Add("Showing the callout menu is allowed");
                }
                if (FieldViewModel.listSelectedProperties.Contains("CanBeDeleted") && FieldOrigin.CanBeDeleted != FieldDestination.CanBeDeleted)
                {
                    differences.Add("Can be deleted");
                }
                if (FieldViewModel.listSelectedProperties.Contains("DefaultValue") && FieldOrigin.DefaultValue != FieldDestination.DefaultValue)
                {
                    differences.Add("Default value");
                }
                if (FieldViewModel.listSelectedProperties.Contains("Description") && FieldOrigin.Description != FieldDestination.Description)
                {
                    differences.Add("Description");
                }
                if (FieldViewModel.listSelectedProperties.Contains("DirectionOfReadingOrder") && FieldOrigin.DirectionOfReadingOrder != FieldDestination.DirectionOfReadingOrder)
                {
                    differences.Add("Direction of reading order");
                }
                if (FieldViewModel.listSelectedProperties.Contains("DisplayedInEditForm") && FieldOrigin.DisplayedInEditForm != FieldDestination.DisplayedInEditForm)
                {
                    differences.Add("Displayed in edit form");
                }
                if (FieldViewModel.listSelectedProperties.Contains("DisplaySize") && FieldOrigin.DisplaySize != FieldDestination.DisplaySize)
                {
                    differences.Add("Display size");
                }
                if (FieldViewModel.listSelectedProperties.Contains("EnforceUniqueValues") && FieldOrigin.EnforceUniqueValues != FieldDestination.EnforceUniqueValues)
                {
                    differences.Add("Enforce uniqueness in column values");
                }
                if (FieldViewModel.listSelectedProperties.Contains("EntityPropertyName") && FieldOrigin.EntityPropertyName != FieldDestination.EntityPropertyName)
                {
                    differences.Add("Entity property name");
                }
                if (FieldViewModel.listSelectedProperties.Contains("FieldCrawlBySearchEngine") && FieldOrigin.FieldCrawlBySearchEngine != FieldDestination.FieldCrawlBySearchEngine)
                {
                    differences.Add("Field crawl by search engine");
                }
                if (FieldViewModel.listSelectedProperties.Contains("FieldTypeDefinition") && FieldOrigin.FieldTypeDefinition != FieldDestination.FieldTypeDefinition)
                {
                    differences.Add("Field type definition");
                }
                if (FieldViewModel.listSelectedProperties.Contains("FieldValueType") && FieldOrigin.FieldValueType != FieldDestination.FieldValueType)
                {
                    differences.Add("Field value type");
                }
                if (FieldViewModel.listSelectedProperties.Contains("FilterableNoRecurrence") && FieldOrigin.FilterableNoRecurrence != FieldDestination.FilterableNoRecurrence)
                {
                    differences.Add("Filterable no recurrence");
                }
                if (FieldViewModel.listSelectedProperties.Contains("Group") && FieldOrigin.Group != FieldDestination.Group)
                {
                    differences.Add("Group");
                }
                // Output follows the order of these checks, not the order of the selection list.
                // For example, with listSelectedProperties holding "Title" then "Hidden", and both
                // values differing between the two fields, the result is ["Hidden", "Title"].
                if (FieldViewModel.listSelectedProperties.Contains("Hidden") && FieldOrigin.Hidden != FieldDestination.Hidden)
                {
                    differences.Add("Hidden");
                }
                // Name, InternalName, StaticName and Title are four independent checks. A field
                // whose naming differs in several of them produces one label for each differing
                // property rather than a single entry.
                if (FieldViewModel.listSelectedProperties.Contains("InternalName") && FieldOrigin.InternalName != FieldDestination.InternalName)
                {
                    differences.Add("Internal name");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsDefaultListField") && FieldOrigin.IsDefaultListField != FieldDestination.IsDefaultListField)
                {
                    differences.Add("Default list field");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsDerivedFromBaseType") && FieldOrigin.IsDerivedFromBaseType != FieldDestination.IsDerivedFromBaseType)
                {
                    differences.Add("Is derived from base field type");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsFieldRequiredValue") && FieldOrigin.IsFieldRequiredValue != FieldDestination.IsFieldRequiredValue)
                {
                    differences.Add("Is field required value");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsFilterable") && FieldOrigin.IsFilterable != FieldDestination.IsFilterable)
                {
                    differences.Add("Field can filtered");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsHiddenThroughUserInterface") && FieldOrigin.IsHiddenThroughUserInterface != FieldDestination.IsHiddenThroughUserInterface)
                {
                    differences.Add("Hidden to UI");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsIndexable") && FieldOrigin.IsIndexable != FieldDestination.IsIndexable)
                {
                    differences.Add("Is indexable");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsReadOnlyField") && FieldOrigin.IsReadOnlyField != FieldDestination.IsReadOnlyField)
                {
                    differences.Add("Is ReadOnly field");
                }
                if (FieldViewModel.listSelectedProperties.Contains("IsReorderable") && FieldOrigin.IsReorderable != FieldDestination.IsReorderable)
                {
                    differences.Add("Is Reorderable");
                }
                if (FieldViewModel.listSelectedProperties.Contains("ListItemMenu") && FieldOrigin.ListItemMenu != FieldDestination.ListItemMenu)
                {
                    differences.Add("List item menu");
                }
                // When only Name differs, just "Name" is added here; the InternalName, StaticName
                // and Title checks add their own labels only if their own values also differ.
                if (FieldViewModel.listSelectedProperties.Contains("Name") && FieldOrigin.Name != FieldDestination.Name)
                {
                    differences.Add("Name");
                }
                if (FieldViewModel.listSelectedProperties.Contains("ParentList") && FieldOrigin.ParentList != FieldDestination.ParentList)
                {
                    differences.Add("Parent list");
                }
                if (FieldViewModel.listSelectedProperties.Contains("Scope") && FieldOrigin.Scope != FieldDestination.Scope)
                {
                    differences.Add("Scope");
                }
                if (FieldViewModel.listSelectedProperties.Contains("Sortable") && FieldOrigin.Sortable != FieldDestination.Sortable)
                {
                    differences.Add("Sortable");
                }
                if (FieldViewModel.listSelectedProperties.Contains("StaticName") && FieldOrigin.StaticName != FieldDestination.StaticName)
                {
                    differences.Add("StaticName");
                }
                if (FieldViewModel.listSelectedProperties.Contains("Title") && FieldOrigin.Title != FieldDestination.Title)
                {
                    differences.Add("Title");
                }
                // Type, FieldTypeDefinition and FieldValueType are compared independently, so one
                // change can show up as up to three labels when all three values differ.
                if (FieldViewModel.listSelectedProperties.Contains("Type") && FieldOrigin.Type != FieldDestination.Type)
                {
                    differences.Add("Type");
                }
                // Version is the last check in every branch. A new property has to be added to all
                // three branches here and to GetLiveDifference, or the selected and full
                // comparisons will report different sets of labels.
                if (FieldViewModel.listSelectedProperties.Contains("Version") && FieldOrigin.Version != FieldDestination.Version)
                {
                    differences.Add("Version");
                }
            }
            else if (FieldViewModel.siteSelectedProperties != null)
            {
                // Reached only when listSelectedProperties is null. The site-level selection uses
                // the same name-then-value checks and the same labels as the list branch, so a
                // given selection gives identical output whichever of the two lists holds it.
                if (FieldViewModel.siteSelectedProperties.Contains("AllowDeletion") && FieldOrigin.AllowDeletion != FieldDestination.AllowDeletion)
                {
                    differences.Add("Allow deletion");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("CalloutMenu") && FieldOrigin.CalloutMenu != FieldDestination.CalloutMenu)
                {
                    differences.Add("Shows a link to the callout menu");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("CalloutMenuAllowed") && FieldOrigin.CalloutMenuAllowed != FieldDestination.CalloutMenuAllowed)
                {
                    differences.Add("Showing the callout menu is allowed");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("CanBeDeleted") && FieldOrigin.CanBeDeleted != FieldDestination.CanBeDeleted)
                {
                    differences.Add("Can be deleted");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("DefaultValue") && FieldOrigin.DefaultValue != FieldDestination.DefaultValue)
                {
                    differences.Add("Default value");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Description") && FieldOrigin.Description != FieldDestination.Description)
                {
                    differences.Add("Description");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("DirectionOfReadingOrder") && FieldOrigin.DirectionOfReadingOrder != FieldDestination.DirectionOfReadingOrder)
                {
                    differences.Add("Direction of reading order");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("DisplayedInEditForm") && FieldOrigin.DisplayedInEditForm != FieldDestination.DisplayedInEditForm)
                {
                    differences.Add("Displayed in edit form");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("DisplaySize") && FieldOrigin.DisplaySize != FieldDestination.DisplaySize)
                {
                    differences.Add("Display size");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("EnforceUniqueValues") && FieldOrigin.EnforceUniqueValues != FieldDestination.EnforceUniqueValues)
                {
                    differences.Add("Enforce uniqueness in column values");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("EntityPropertyName") && FieldOrigin.EntityPropertyName != FieldDestination.EntityPropertyName)
                {
                    differences.Add("Entity property name");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("FieldCrawlBySearchEngine") && FieldOrigin.FieldCrawlBySearchEngine != FieldDestination.FieldCrawlBySearchEngine)
                {
                    differences.Add("Field crawl by search engine");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("FieldTypeDefinition") && FieldOrigin.FieldTypeDefinition != FieldDestination.FieldTypeDefinition)
                {
                    differences.Add("Field type definition");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("FieldValueType") && FieldOrigin.FieldValueType != FieldDestination.FieldValueType)
                {
                    differences.Add("Field value type");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("FilterableNoRecurrence") && FieldOrigin.FilterableNoRecurrence != FieldDestination.FilterableNoRecurrence)
                {
                    differences.Add("Filterable no recurrence");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Group") && FieldOrigin.Group != FieldDestination.Group)
                {
                    differences.Add("Group");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Hidden") && FieldOrigin.Hidden != FieldDestination.Hidden)
                {
                    differences.Add("Hidden");
                }
                // Like every check in this branch, this one reads the two values only when
                // "InternalName" is in siteSelectedProperties; otherwise the property is skipped
                // without touching either argument.
                if (FieldViewModel.siteSelectedProperties.Contains("InternalName") && FieldOrigin.InternalName != FieldDestination.InternalName)
                {
                    differences.Add("Internal name");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsDefaultListField") && FieldOrigin.IsDefaultListField != FieldDestination.IsDefaultListField)
                {
                    differences.Add("Default list field");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsDerivedFromBaseType") && FieldOrigin.IsDerivedFromBaseType != FieldDestination.IsDerivedFromBaseType)
                {
                    differences.Add("Is derived from base field type");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsFieldRequiredValue") && FieldOrigin.IsFieldRequiredValue != FieldDestination.IsFieldRequiredValue)
                {
                    differences.Add("Is field required value");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsFilterable") && FieldOrigin.IsFilterable != FieldDestination.IsFilterable)
                {
                    differences.Add("Field can filtered");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsHiddenThroughUserInterface") && FieldOrigin.IsHiddenThroughUserInterface != FieldDestination.IsHiddenThroughUserInterface)
                {
                    differences.Add("Hidden to UI");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsIndexable") && FieldOrigin.IsIndexable != FieldDestination.IsIndexable)
                {
                    differences.Add("Is indexable");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsReadOnlyField") && FieldOrigin.IsReadOnlyField != FieldDestination.IsReadOnlyField)
                {
                    differences.Add("Is ReadOnly field");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("IsReorderable") && FieldOrigin.IsReorderable != FieldDestination.IsReorderable)
                {
                    differences.Add("Is Reorderable");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("ListItemMenu") && FieldOrigin.ListItemMenu != FieldDestination.ListItemMenu)
                {
                    differences.Add("List item menu");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Name") && FieldOrigin.Name != FieldDestination.Name)
                {
                    differences.Add("Name");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("ParentList") && FieldOrigin.ParentList != FieldDestination.ParentList)
                {
                    differences.Add("Parent list");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Scope") && FieldOrigin.Scope != FieldDestination.Scope)
                {
                    differences.Add("Scope");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Sortable") && FieldOrigin.Sortable != FieldDestination.Sortable)
                {
                    differences.Add("Sortable");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("StaticName") && FieldOrigin.StaticName != FieldDestination.StaticName)
                {
                    differences.Add("StaticName");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Title") && FieldOrigin.Title != FieldDestination.Title)
                {
                    differences.Add("Title");
                }
                if (FieldViewModel.siteSelectedProperties.Contains("Type") && FieldOrigin.Type != FieldDestination.Type)
                {
                    differences.Add("Type");
                }
                // Final check of the site branch. When siteSelectedProperties is non-null but
                // contains none of these property names, the method returns an empty list.
                if (FieldViewModel.siteSelectedProperties.Contains("Version") && FieldOrigin.Version != FieldDestination.Version)
                {
                    differences.Add("Version");
                }
            }
            else
            {
                // Full comparison, used only when both selection lists are null. Every property is
                // compared unconditionally, matching GetLiveDifference check for check. Because
                // both arguments are read here without any selection test, a null FieldOrigin or
                // FieldDestination throws a NullReferenceException on this first comparison.
                if (FieldOrigin.AllowDeletion != FieldDestination.AllowDeletion)
                {
                    differences.Add("Allow deletion");
                }
                if (FieldOrigin.CalloutMenu != FieldDestination.CalloutMenu)
                {
                    differences.Add("Shows a link to the callout menu");
                }
                if (FieldOrigin.CalloutMenuAllowed != FieldDestination.CalloutMenuAllowed)
                {
                    differences.Add("Showing the callout menu is allowed");
                }
                if (FieldOrigin.CanBeDeleted != FieldDestination.CanBeDeleted)
                {
                    differences.Add("Can be deleted");
                }
                if (FieldOrigin.DefaultValue != FieldDestination.DefaultValue)
                {
                    differences.Add("Default value");
                }
                // For example, if the two fields differ only in Description and Hidden, this
                // branch returns ["Description", "Hidden"], in check order.
                if (FieldOrigin.Description != FieldDestination.Description)
                {
                    differences.Add("Description");
                }
                if (FieldOrigin.DirectionOfReadingOrder != FieldDestination.DirectionOfReadingOrder)
                {
                    differences.Add("Direction of reading order");
                }
                if (FieldOrigin.DisplayedInEditForm != FieldDestination.DisplayedInEditForm)
                {
                    differences.Add("Displayed in edit form");
                }
                if (FieldOrigin.DisplaySize != FieldDestination.DisplaySize)
                {
                    differences.Add("Display size");
                }
                if (FieldOrigin.EnforceUniqueValues != FieldDestination.EnforceUniqueValues)
                {
                    differences.Add("Enforce uniqueness in column values");
                }
                if (FieldOrigin.EntityPropertyName != FieldDestination.EntityPropertyName)
                {
                    differences.Add("Entity property name");
                }
                if (FieldOrigin.FieldCrawlBySearchEngine != FieldDestination.FieldCrawlBySearchEngine)
                {
                    differences.Add("Field crawl by search engine");
                }
                if (FieldOrigin.FieldTypeDefinition != FieldDestination.FieldTypeDefinition)
                {
                    differences.Add("Field type definition");
                }
                if (FieldOrigin.FieldValueType != FieldDestination.FieldValueType)
                {
                    differences.Add("Field value type");
                }
                if (FieldOrigin.FilterableNoRecurrence != FieldDestination.FilterableNoRecurrence)
                {
                    differences.Add("Filterable no recurrence");
                }
                if (FieldOrigin.Group != FieldDestination.Group)
                {
                    differences.Add("Group");
                }
                if (FieldOrigin.Hidden != FieldDestination.Hidden)
                {
                    differences.Add("Hidden");
                }
                if (FieldOrigin.InternalName != FieldDestination.InternalName)
                {
                    differences.Add("Internal name");
                }
                if (FieldOrigin.IsDefaultListField != FieldDestination.IsDefaultListField)
                {
                    differences.Add("Default list field");
                }
                if (FieldOrigin.IsDerivedFromBaseType != FieldDestination.IsDerivedFromBaseType)
                {
                    differences.Add("Is derived from base field type");
                }
                if (FieldOrigin.IsFieldRequiredValue != FieldDestination.IsFieldRequiredValue)
                {
                    differences.Add("Is field required value");
                }
                if (FieldOrigin.IsFilterable != FieldDestination.IsFilterable)
                {
                    differences.Add("Field can filtered");
                }
                // The label for IsHiddenThroughUserInterface is "Hidden to UI", distinct from the
                // "Hidden" label of the Hidden property, so both labels appear when both
                // properties differ.
                if (FieldOrigin.IsHiddenThroughUserInterface != FieldDestination.IsHiddenThroughUserInterface)
                {
                    differences.Add("Hidden to UI"); ;
                }
                if (FieldOrigin.IsIndexable != FieldDestination.IsIndexable)
                {
                    differences.Add("Is indexable");
                }
                if (FieldOrigin.IsReadOnlyField != FieldDestination.IsReadOnlyField)
                {
                    differences.Add("Is ReadOnly field");
                }
                if (FieldOrigin.IsReorderable != FieldDestination.IsReorderable)
                {
                    differences.Add("Is Reorderable");
                }
                if (FieldOrigin.ListItemMenu != FieldDestination.ListItemMenu)
                {
                    differences.Add("List item menu");
                }
                if (FieldOrigin.Name != FieldDestination.Name)
                {
                    differences.Add("Name");
                }
                if (FieldOrigin.ParentList != FieldDestination.ParentList)
                {
                    differences.Add("Parent list");
                }
                if (FieldOrigin.Scope != FieldDestination.Scope)
                {
                    differences.Add("Scope");
                }
                if (FieldOrigin.Sortable != FieldDestination.Sortable)
                {
                    differences.Add("Sortable");
                }
                if (FieldOrigin.StaticName != FieldDestination.StaticName)
                {
                    differences.Add("StaticName");
                }
                if (FieldOrigin.Title != FieldDestination.Title)
                {
                    differences.Add("Title");
                }
                if (FieldOrigin.Type != FieldDestination.Type)
                {
                    differences.Add("Type");
                }
                // Last comparison of the full branch. Reaching the return with an empty list means
                // all 35 properties compared equal.
                if (FieldOrigin.Version != FieldDestination.Version)
                {
                    differences.Add("Version");
                }
            }
            // Returns the collected labels. The list is created fresh in this call, so the caller
            // may modify it without affecting later calls.
            return differences;
        }



     //Live

        public static List<string> GetLiveDifference(this FieldViewModel FieldOrigin, FieldViewModel FieldDestination)
        {
            // GetLiveDifference compares all 35 properties every time and ignores
            // listSelectedProperties and siteSelectedProperties, so its result depends only on the
            // two arguments. Its checks, labels and order are the same as the full branch of
            // GetDifference, so for the same pair of fields the two methods agree whenever both
            // selection lists are null.
            List<string> differences = new List<string>();

           
                // There is no selection test here, so both arguments are read on this first check;
                // a null argument throws at once instead of producing an empty list.
                if (FieldOrigin.AllowDeletion != FieldDestination.AllowDeletion)
                {
                    differences.Add("Allow deletion");
                }
                if (FieldOrigin.CalloutMenu != FieldDestination.CalloutMenu)
                {
                    differences.Add("Shows a link to the callout menu");
                }
                if (FieldOrigin.CalloutMenuAllowed != FieldDestination.CalloutMenuAllowed)
                {
                    differences.Add("Showing the callout menu is allowed");
                }
                if (FieldOrigin.CanBeDeleted != FieldDestination.CanBeDeleted)
                {
                    differences.Add("Can be deleted");
                }
                if (FieldOrigin.DefaultValue != FieldDestination.DefaultValue)
                {
                    differences.Add("Default value");
                }
                if (FieldOrigin.Description != FieldDestination.Description)
                {
                    differences.Add("Description");
                }
                if (FieldOrigin.DirectionOfReadingOrder != FieldDestination.DirectionOfReadingOrder)
                {
                    differences.Add("Direction of reading order");
                }
                if (FieldOrigin.DisplayedInEditForm != FieldDestination.DisplayedInEditForm)
                {
                    differences.Add("Displayed in edit form");
                }
                if (FieldOrigin.DisplaySize != FieldDestination.DisplaySize)
                {
                    differences.Add("Display size");
                }
                if (FieldOrigin.EnforceUniqueValues != FieldDestination.EnforceUniqueValues)
                {
                    differences.Add("Enforce uniqueness in column values");
                }
                if (FieldOrigin.EntityPropertyName != FieldDestination.EntityPropertyName)
                {
                    differences.Add("Entity property name");
                }
                if (FieldOrigin.FieldCrawlBySearchEngine != FieldDestination.FieldCrawlBySearchEngine)
                {
                    differences.Add("Field crawl by search engine");
                }
                if (FieldOrigin.FieldTypeDefinition != FieldDestination.FieldTypeDefinition)
                {
                    differences.Add("Field type definition");
                }
                if (FieldOrigin.FieldValueType != FieldDestination.FieldValueType)
                {
                    differences.Add("Field value type");
                }
                if (FieldOrigin.FilterableNoRecurrence != FieldDestination.FilterableNoRecurrence)
                {
                    differences.Add("Filterable no recurrence");
                }
                if (FieldOrigin.Group != FieldDestination.Group)
                {
                    differences.Add("Group");
                }
                if (FieldOrigin.Hidden != FieldDestination.Hidden)
                {
                    differences.Add("Hidden");
                }
                if (FieldOrigin.InternalName != FieldDestination.InternalName)
                {
                    differences.Add("Internal name");
                }
                if (FieldOrigin.IsDefaultListField != FieldDestination.IsDefaultListField)
                {
                    differences.Add("Default list field");
                }
                if (FieldOrigin.IsDerivedFromBaseType != FieldDestination.IsDerivedFromBaseType)
                {
                    differences.Add("Is derived from base field type");
                }
                if (FieldOrigin.IsFieldRequiredValue != FieldDestination.IsFieldRequiredValue)
                {
                    differences.Add("Is field required value");
                }
                // Labels here must stay identical to those in GetDifference. Results from both
                // methods use the same strings, so a consumer can handle them with one mapping.
                if (FieldOrigin.IsFilterable != FieldDestination.IsFilterable)
                {
                    differences.Add("Field can filtered");
                }
                if (FieldOrigin.IsHiddenThroughUserInterface != FieldDestination.IsHiddenThroughUserInterface)
                {
                    differences.Add("Hidden to UI");
                }
                if (FieldOrigin.IsIndexable != FieldDestination.IsIndexable)
                {
                    differences.Add("Is indexable");
                }
                if (FieldOrigin.IsReadOnlyField != FieldDestination.IsReadOnlyField)
                {
                    differences.Add("Is ReadOnly field");
                }
                if (FieldOrigin.IsReorderable != FieldDestination.IsReorderable)
                {
                    differences.Add("Is Reorderable");
                }
                if (FieldOrigin.ListItemMenu != FieldDestination.ListItemMenu)
                {
                    differences.Add("List item menu");
                }
                // As in GetDifference, Name, InternalName, StaticName and Title are each compared
                // separately and can each add their own label.
                if (FieldOrigin.Name != FieldDestination.Name)
                {
                    differences.Add("Name");
                }
                if (FieldOrigin.ParentList != FieldDestination.ParentList)
                {
                    differences.Add("Parent list");
                }
                if (FieldOrigin.Scope != FieldDestination.Scope)
                {
                    differences.Add("Scope");
                }
                if (FieldOrigin.Sortable != FieldDestination.Sortable)
                {
                    differences.Add("Sortable");
                }
                if (FieldOrigin.StaticName != FieldDestination.StaticName)
                {
                    differences.Add("StaticName");
                }
                if (FieldOrigin.Title != FieldDestination.Title)
                {
                    differences.Add("Title");
                }
                // Type is compared independently of FieldTypeDefinition and FieldValueType, which
                // were checked above.
                if (FieldOrigin.Type != FieldDestination.Type)
                {
                    differences.Add("Type");
                }
                if (FieldOrigin.Version != FieldDestination.Version)
                {
                    differences.Add("Version");
                }
            
            // Returns a new list on each call; it is empty when every one of the 35 properties
            // compares equal.
            return differences;
        }
    }
}
