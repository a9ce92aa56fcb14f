namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// List item metadata view model extension: the metadata in which two captures of a list item
    /// differ.
    /// </summary>
    public static class ListItemMetaDataViewModelExtension
    {
        /// <summary>
        /// Get Difference
        /// </summary>
        /// <param name="itemSource">Item of the primary capture</param>
        /// <param name="itemDestination">Item of the compared capture</param>
        /// <returns>The labels of the differing metadata, in the grid's column order</returns>
        public static List<string> GetDifference(this ListItemMetaDataViewModel itemSource, ListItemMetaDataViewModel itemDestination)
        {
            List<string> result = new List<string>();
            Compare(result, "Item Name", itemSource.ItemName, itemDestination.ItemName);
            Compare(result, "Item Url", itemSource.ItemUrl, itemDestination.ItemUrl);
            Compare(result, "Content Type", itemSource.ContentType, itemDestination.ContentType);
            Compare(result, "Created", itemSource.Created, itemDestination.Created);
            Compare(result, "Created By", itemSource.CreatedBy, itemDestination.CreatedBy);
            Compare(result, "Modified", itemSource.Modified, itemDestination.Modified);
            Compare(result, "Modified By", itemSource.ModifiedBy, itemDestination.ModifiedBy);
            Compare(result, "Check Sum", itemSource.CheckSum, itemDestination.CheckSum);
            return result;
        }

        private static void Compare(List<string> result, string label, string source, string destination)
        {
            if (!string.Equals(source, destination, StringComparison.Ordinal))
            {
                result.Add(label);
            }
        }
    }
}
