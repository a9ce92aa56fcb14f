using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    /// <summary>
    /// UserCustomAction ViewModel
    /// </summary>
    public class CompareUserCustomActionViewModel
    {
        /// <summary>
        /// List UniqueId
        /// </summary>
        public int ListUniqueId { get; set; }

        /// <summary>
        /// List Id
        /// </summary>
        public string ListId { get; set; }

        /// <summary>
        /// Compare job Id
        /// </summary>
        public int JobId { get; set; }

        /// <summary>
        /// List Name
        /// </summary>
        [DisplayName("Name")]
        public string ListName { get; set; }

        /// <summary>
        /// List Url
        /// </summary>
        public string ListUrl { get; set; }

        /// <summary>
        /// UserCustomAction Id
        /// </summary>
        public string UserCustomActionId { get; set; }

        /// <summary>
        /// UserCustomAction UniqueId
        /// </summary>
        public int UserCustomActionUniqueId { get; set; }

        /// <summary>
        /// UserCustomAction Name
        /// </summary>
        public string UserCustomActionName { get; set; }

        /// <summary>
        /// Flag
        /// </summary>
        public string Flag { get; set; }

        /// <summary>
        /// Difference
        /// </summary>
        public string Difference { get; set; }

        /// <summary>
        /// ParentWeb Url
        /// </summary>
        public string ParentWebUrl { get; set; }

        /// <summary>
        /// ImageUrl
        /// </summary>
        public string ImageUrl { get; set; }

        /// <summary>
        /// Is Source ?
        /// </summary>
        public bool IsSource { get; set; }
    }

    /// <summary>
    /// Matches custom action rows within a list. ListUrl, ImageUrl and IsSource are excluded from
    /// the match.
    /// </summary>
    public class CompareUserCustomActionComparer : IEqualityComparer<CompareUserCustomActionViewModel>
    {
        #region IEqualityComparer<CompareUserCustomActionViewModel> Members

        /// <summary>
        /// Compare
        /// </summary>
        public bool Equals(CompareUserCustomActionViewModel x, CompareUserCustomActionViewModel y)
        {

            // The same instance, or two nulls, counts as equal.
            if (Object.ReferenceEquals(x, y)) return true;

            // Exactly one side is null, so the rows are unequal and no property is read.
            if (Object.ReferenceEquals(x, null) || Object.ReferenceEquals(y, null))
                return false;

            // Nine fields must agree, and Flag and Difference count. Strings compare ordinally and
            // case-sensitively.
            return x.ListUniqueId == y.ListUniqueId && x.UserCustomActionUniqueId == y.UserCustomActionUniqueId && x.ListName == y.ListName && x.UserCustomActionName == y.UserCustomActionName && x.ParentWebUrl == y.ParentWebUrl && x.UserCustomActionId == y.UserCustomActionId && x.JobId == y.JobId && x.Flag == y.Flag && x.Difference == y.Difference;
        }

        /// <summary>
        /// HashCodes
        /// </summary>
        public int GetHashCode(CompareUserCustomActionViewModel product)
        {
            // A null row hashes to 0, consistent with two nulls being equal.
            if (Object.ReferenceEquals(product, null)) return 0;

            // A null UserCustomActionName adds 0.
            int hashProductName = product.UserCustomActionName == null ? 0 : product.UserCustomActionName.GetHashCode();

            // A null ParentWebUrl adds 0.
            int hashProductCode = product.ParentWebUrl == null ? 0 : product.ParentWebUrl.GetHashCode();

            int hashProductCode1 = product.UserCustomActionUniqueId.GetHashCode();

            // The hash uses name, parent web URL and UniqueId, all of which are also compared in
            // Equals.
            return hashProductName ^ hashProductCode ^ hashProductCode1;
        }

        #endregion
    }
}
