/*
 * Adds a GetDifference extension that compares two ContentDBViewModel instances field by field and
 * returns the display labels of the fields that differ. The comparison uses string ==, which is
 * ordinal and case-sensitive and treats two nulls as equal.
 */
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public static class ContentDBViewModelExtension
    {
        /// <summary>
        /// Delegate type for a callback that receives one ContentDBViewModel.
        /// </summary>
        public delegate void ContentDBViewModelExtensionCallback(ContentDBViewModel ContentDBSource);

        /// <summary>
        /// Origin must not be null, because reading its first property throws
        /// NullReferenceException and nothing here catches it; the same holds for Destination. For
        /// example, origin SiteCount "3" and destination "4", with all else equal, return ["Sites
        /// count"], while identical inputs return an empty list. The list follows the check order
        /// below, not the property declaration order.
        /// </summary>
        public static List<string> GetDifference(this ContentDBViewModel ContentDBOrigin, ContentDBViewModel ContentDBDestination)
        {
            List<string> modelProperties = new List<string>();

            if (ContentDBOrigin.DiskSizeRequiredForBackup != ContentDBDestination.DiskSizeRequiredForBackup)
            { modelProperties.Add("Disk size required for backup"); }

            if (ContentDBOrigin.Id != ContentDBDestination.Id)
            { modelProperties.Add("Id"); }

            if (ContentDBOrigin.IsAttachedToFarm != ContentDBDestination.IsAttachedToFarm)
            { modelProperties.Add("Attached to Farm"); }

            if (ContentDBOrigin.IsExistsInFarm != ContentDBDestination.IsExistsInFarm)
            { modelProperties.Add("Exists in Farm"); }

            if (ContentDBOrigin.MaximumNumberofSites != ContentDBDestination.MaximumNumberofSites)
            { modelProperties.Add("Maximum numberof Sites"); }

            if (ContentDBOrigin.Name != ContentDBDestination.Name)
            { modelProperties.Add("Name"); }

            if (ContentDBOrigin.Server != ContentDBDestination.Server)
            { modelProperties.Add("Server"); }

            if (ContentDBOrigin.SiteCount != ContentDBDestination.SiteCount)
            { modelProperties.Add("Sites count"); }

            return modelProperties;
        }
    }
}
