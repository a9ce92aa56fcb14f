using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public static class ListPermissionViewModelExtension
    {
        /// <summary>
        /// The display labels of the list permission properties that differ between the source
        /// entry and the target entry (the list permission compare of CompareTracker).
        /// </summary>
        public static List<String> GetDifference(this ListPermissionViewModel templateSource, ListPermissionViewModel templateDestination)
        {
            List<string> diffrence = new List<string>();
            if (templateSource.Name != templateDestination.Name)
                diffrence.Add("Name");
            if (templateSource.AccountType != templateDestination.AccountType)
                diffrence.Add("Account Type");
            if (templateSource.PermissionLevel != templateDestination.PermissionLevel)
                diffrence.Add("Permission Level");
            if (templateSource.Type != templateDestination.Type)
                diffrence.Add("Type");
            if (templateSource.GroupDescription != templateDestination.GroupDescription)
                diffrence.Add("Group Description");
            if (templateSource.UniqueAncestor != templateDestination.UniqueAncestor)
                diffrence.Add("Unique Ancestor");
            return diffrence;
        }
    }
}
