/*
 * Compares two ListtemplateViewModel instances field by field and returns the display labels of
 * the fields whose values differ. GetDifference checks up to fourteen fields, and it can be
 * narrowed by the static ListtemplateViewModel.listTemplatesSelectedProperties collection.
 * GetLiveDifference ignores that collection and always checks a fixed set of thirteen fields. Both
 * methods build a new list on each call in a fixed field order and do not modify either template.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Declaring the listtemplate view model.
    /// </summary>
    public static class ListtemplateViewModelExtension
    {
        /// <summary>
        /// Represents th listtemplate view model.
        /// </summary>
        /// <param name="templateSource"></param>
        public delegate void ListtemplateViewModelCallback(ListtemplateViewModel templateSource);

        /// <summary>
        /// Get listtemplate difference between both listtemplate
        /// </summary>
        /// <param name="templateSource"></param>
        /// <param name="templateDestination"></param>
        /// <returns></returns>
        public static List<string> GetDifference(this ListtemplateViewModel templateSource, ListtemplateViewModel templateDestination)
        {
            // A new list is built on each call. Entries appear in the fixed order of the checks
            // below, not in the order of the selection collection, and the list stays empty when
            // nothing differs.
            List<string> difference = new List<string>();
            // A null selection means every field is compared in the else branch. A non-null but
            // empty collection matches no property names, so the result is always an empty list.
            if (ListtemplateViewModel.listTemplatesSelectedProperties != null)
            {
                // Each check first needs the property's code name, such as "AllowFolderCreation",
                // to be in the selection, and then compares the two values with !=. The label
                // added is the display text, not the property name. Both arguments are
                // dereferenced, so a null template on either side throws a NullReferenceException.
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("AllowFolderCreation") && templateSource.AllowFolderCreation != templateDestination.AllowFolderCreation)
                {
                    difference.Add("Allow folder creation");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("BaseType") && templateSource.BaseType != templateDestination.BaseType)
                {
                    difference.Add("Base type");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("CategoryType") && templateSource.CategoryType != templateDestination.CategoryType)
                {
                    difference.Add("Category type");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("DocumentTemplate") && templateSource.DocumentTemplate != templateDestination.DocumentTemplate)
                {
                    difference.Add("Document template");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("EditPage") && templateSource.EditPage != templateDestination.EditPage)
                {
                    difference.Add("Edit page");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("FeatureID") && templateSource.FeatureID != templateDestination.FeatureID)
                {
                    difference.Add("Feature ID");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("Hidden") && templateSource.Hidden != templateDestination.Hidden)
                {
                    difference.Add("Hidden");
                }
                // ImageUrl is compared here, but GetLiveDifference does not compare it.
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("ImageUrl") && templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    difference.Add("Image URL");
                }

                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("InternalName") && templateSource.InternalName != templateDestination.InternalName)
                {
                    difference.Add("Internal name");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("IsCustomTemplate") && templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    difference.Add("Is Custom template");
                }
                // For example, if the selection holds "Name" and "Hidden", the source Name is "A"
                // and the destination Name is "B", and both Hidden values are equal, the result is
                // exactly ["Name"]. Other fields are skipped even when they differ.
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("Name") && templateSource.Name != templateDestination.Name)
                {
                    difference.Add("Name");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("NewPage") && templateSource.NewPage != templateDestination.NewPage)
                {
                    difference.Add("New page");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("Type") && templateSource.Type != templateDestination.Type)
                {
                    // The label carries a trailing space ("Type "), so any caller that matches
                    // labels as strings must include that space.
                    difference.Add("Type ");
                }
                if (ListtemplateViewModel.listTemplatesSelectedProperties.Contains("Unique") && templateSource.Unique != templateDestination.Unique)
                {
                    difference.Add("Unique");
                }
            }
            else
            {
                // This unfiltered branch runs the same fourteen checks in the same order and with
                // the same labels as the filtered branch. A field that differs therefore gets the
                // same entry whether or not a selection is set.
                if (templateSource.AllowFolderCreation != templateDestination.AllowFolderCreation)
                {
                    difference.Add("Allow folder creation");
                }
                if (templateSource.BaseType != templateDestination.BaseType)
                {
                    difference.Add("Base type");
                }
                if (templateSource.CategoryType != templateDestination.CategoryType)
                {
                    difference.Add("Category type");
                }
                if (templateSource.DocumentTemplate != templateDestination.DocumentTemplate)
                {
                    difference.Add("Document template");
                }
                if (templateSource.EditPage != templateDestination.EditPage)
                {
                    difference.Add("Edit page");
                }
                if (templateSource.FeatureID != templateDestination.FeatureID)
                {
                    difference.Add("Feature ID");
                }
                if (templateSource.Hidden != templateDestination.Hidden)
                {
                    difference.Add("Hidden");
                }
                // Without a selection, an ImageUrl mismatch is reported here as well.
                if (templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    difference.Add("Image URL");
                }

                if (templateSource.InternalName != templateDestination.InternalName)
                {
                    difference.Add("Internal name");
                }
                if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    difference.Add("Is Custom template");
                }
                if (templateSource.Name != templateDestination.Name)
                {
                    difference.Add("Name");
                }
                if (templateSource.NewPage != templateDestination.NewPage)
                {
                    difference.Add("New page");
                }
                if (templateSource.Type != templateDestination.Type)
                {
                    // The trailing space in this label matches the filtered branch.
                    difference.Add("Type ");
                }
                if (templateSource.Unique != templateDestination.Unique)
                {
                    difference.Add("Unique");
                }
            }
            // The caller gets the list even when it is empty, so callers test Count rather than
            // null.
            return difference;
        }

        /// <summary>
        /// Getting the livedifference between both objects
        /// </summary>
        /// <param name="templateSource"></param>
        /// <param name="templateDestination"></param>
        /// <returns></returns>
        public static List<string> GetLiveDifference(this ListtemplateViewModel templateSource, ListtemplateViewModel templateDestination)
        {
            // The selection collection is not consulted here, so every call compares the same
            // thirteen fields regardless of what the user selected.
            List<string> difference = new List<string>();
            if (templateSource.AllowFolderCreation != templateDestination.AllowFolderCreation)
            {
                difference.Add("Allow folder creation");
            }
            if (templateSource.BaseType != templateDestination.BaseType)
            {
                difference.Add("Base type");
            }
            if (templateSource.CategoryType != templateDestination.CategoryType)
            {
                difference.Add("Category type");
            }
            if (templateSource.DocumentTemplate != templateDestination.DocumentTemplate)
            {
                difference.Add("Document template");
            }
            if (templateSource.EditPage != templateDestination.EditPage)
            {
                difference.Add("Edit page");
            }
            if (templateSource.FeatureID != templateDestination.FeatureID)
            {
                difference.Add("Feature ID");
            }

            if (templateSource.Hidden != templateDestination.Hidden)
            {
                difference.Add("Hidden");
            }

            // Because ImageUrl is skipped, the same pair of templates with no selection set can
            // give one more entry from GetDifference ("Image URL") than from this method. All
            // other entries match in order and text.
            if (templateSource.InternalName != templateDestination.InternalName)
            {
                difference.Add("Internal name");
            }
            if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
            {
                difference.Add("Is Custom template");
            }
            if (templateSource.Name != templateDestination.Name)
            {
                difference.Add("Name");
            }
            if (templateSource.NewPage != templateDestination.NewPage)
            {
                difference.Add("New page");
            }
            if (templateSource.Type != templateDestination.Type)
            {
                // This label keeps the same trailing space as in GetDifference, so results from
                // both methods stay comparable as strings.
                difference.Add("Type ");
            }
            if (templateSource.Unique != templateDestination.Unique)
            {
                difference.Add("Unique");
            }
            // Returns an empty list when all thirteen compared fields are equal, for example when
            // both templates came from the same source values.
            return difference;
        }
    }
}
