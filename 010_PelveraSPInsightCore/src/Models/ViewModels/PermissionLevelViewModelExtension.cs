/*
 * Compares two permission-level view models and reports which fields differ, as a list of display
 * labels. The static sitePermissionLevelSelectedProperties setting decides the scope. When it is
 * set, only the fields it names are compared. When it is null, all six fields are compared. Labels
 * are always added in the same order: Name, Description, Hidden, Base Permissions, Order, Type.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public static class PermissionLevelViewModelExtension
    {
        public delegate void PermissionLevelViewModelCallback(PermissionLevelViewModel templateSource);

        /// <summary>
        /// Both arguments are dereferenced directly, so a null source or destination throws. This
        /// happens unless the selection is a non-null collection with none of the six names.
        /// Example: with a selection of {"Name", "Order"} and models that differ in Name and
        /// Hidden, the result is ["Name"].
        /// </summary>
        public static List<string> GetDifference(this PermissionLevelViewModel templateSource, PermissionLevelViewModel templateDestination)
        {
            List<string> result = new List<string>();

            // A non-null but empty selection skips every check and yields an empty list. Only null
            // means "compare everything".
            if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties != null)
            {
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("Name"))
                {
                    if (templateSource.Name != templateDestination.Name)
                    {
                        result.Add("Name");
                    }
                }
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("Description"))
                {
                    if (templateSource.Description != templateDestination.Description)
                    {
                        result.Add("Description");
                    }
                }
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("Hidden"))
                {
                    if (templateSource.Hidden != templateDestination.Hidden)
                    {
                        result.Add("Hidden");
                    }
                }
                // The selection key is "BasePermissions", but the added label is "Base
                // Permissions". Callers cannot match result entries back to selection keys for
                // this field.
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("BasePermissions"))
                {
                    if (templateSource.BasePermissions != templateDestination.BasePermissions)
                    {
                        result.Add("Base Permissions");
                    }
                }
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("Order"))
                {
                    if (templateSource.Order != templateDestination.Order)
                    {
                        result.Add("Order");
                    }
                }
                if (PermissionLevelViewModel.sitePermissionLevelSelectedProperties.Contains("Type"))
                {
                    if (templateSource.Type != templateDestination.Type)
                    {
                        result.Add("Type");
                    }
                }
            }
            else
            {

                // This fallback runs the same six checks as above, without filtering, and adds
                // labels in the same order.
                if (templateSource.Name != templateDestination.Name)
                {
                    result.Add("Name");
                }

                if (templateSource.Description != templateDestination.Description)
                {
                    result.Add("Description");
                }

                if (templateSource.Hidden != templateDestination.Hidden)
                {
                    result.Add("Hidden");
                }

                if (templateSource.BasePermissions != templateDestination.BasePermissions)
                {
                    result.Add("Base Permissions");
                }

                if (templateSource.Order != templateDestination.Order)
                {
                    result.Add("Order");
                }

                if (templateSource.Type != templateDestination.Type)
                {
                    result.Add("Type");
                }
            }

            // Returns an empty list, never null, when no compared field differs.
            return result;
        }
    }
}
