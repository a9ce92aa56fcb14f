/*
 * Compares two user view models and returns readable labels for the properties whose values
 * differ. Six properties are checked, and the labels appear in a fixed order: Name, Browse User
 * Information, Participated Groups, Account Type, Is Site Admin, Login Name. GetDifference narrows
 * the comparison through the static UserViewModel.siteUsersSelectedProperties collection, which it
 * reads at call time, so its result depends on whatever was stored there beforehand.
 * GetLiveDifference makes the same six comparisons without that filter. Both methods read
 * properties of both arguments, so a null model throws.
 */
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// User view model extension
    /// </summary>
    public static class UserViewModelExtension
    {
        /// <summary>
        /// User View Model Call back
        /// </summary>
        /// <param name="templateSource">Template source</param>
        public delegate void UserViewModelCallback(UserViewModel templateSource);

        /// <summary>
        /// Get Difference
        /// </summary>
        /// <param name="templateSource">Template source</param>
        /// <param name="templateDestination">Template destination</param>
        /// <returns>List of string value</returns>
        public static List<string> GetDifference(this UserViewModel templateSource, UserViewModel templateDestination)
        {
            // Starts empty, so identical models, or a selection naming none of the six properties,
            // yield an empty list rather than null.
            List<string> result = new List<string>();

            // If the property has values during import/export
            if (UserViewModel.siteUsersSelectedProperties != null)
            {
                // The selection is matched against property names without spaces, while the label
                // added uses the spaced form. For example, with the selection {"Name",
                // "LoginName"} and models differing in Name and AccountType, only "Name" is
                // returned because AccountType is not selected.
                if (UserViewModel.siteUsersSelectedProperties.Contains("Name") && templateSource.Name != templateDestination.Name)
                {
                    result.Add("Name");
                }

                if (UserViewModel.siteUsersSelectedProperties.Contains("BrowseUserInformation") && templateSource.BrowseUserInformation != templateDestination.BrowseUserInformation)
                {
                    result.Add("Browse User Information");
                }

                if (UserViewModel.siteUsersSelectedProperties.Contains("ParticipatedGroups") && templateSource.ParticipatedGroups != templateDestination.ParticipatedGroups)
                {
                    result.Add("Participated Groups");
                }

                if (UserViewModel.siteUsersSelectedProperties.Contains("AccountType") && templateSource.AccountType != templateDestination.AccountType)
                {
                    result.Add("Account Type");
                }

                if (UserViewModel.siteUsersSelectedProperties.Contains("IsSiteAdmin") && templateSource.IsSiteAdmin != templateDestination.IsSiteAdmin)
                {
                    result.Add("Is Site Admin");
                }

                if (UserViewModel.siteUsersSelectedProperties.Contains("LoginName") && templateSource.LoginName != templateDestination.LoginName)
                {
                    result.Add("Login Name");
                }
            }
            else
            {
                // With no selection stored, all six properties are compared, so the same two
                // models as above would yield "Name" and then "Account Type".
                if (templateSource.Name != templateDestination.Name)
                {
                    result.Add("Name");
                }

                if (templateSource.BrowseUserInformation != templateDestination.BrowseUserInformation)
                {
                    result.Add("Browse User Information");
                }

                if (templateSource.ParticipatedGroups != templateDestination.ParticipatedGroups)
                {
                    result.Add("Participated Groups");
                }

                if (templateSource.AccountType != templateDestination.AccountType)
                {
                    result.Add("Account Type");
                }

                if (templateSource.IsSiteAdmin != templateDestination.IsSiteAdmin)
                {
                    result.Add("Is Site Admin");
                }

                if (templateSource.LoginName != templateDestination.LoginName)
                {
                    result.Add("Login Name");
                }
            }

            // A new list is built on every call, so changing it does not affect later comparisons.
            return result;
        }

        /// <summary>
        /// Get Live Difference
        /// </summary>
        /// <param name="templateSource">Template source</param>
        /// <param name="templateDestination">Template destination</param>
        /// <returns>List of string value</returns>
        public static List<string> GetLiveDifference(this UserViewModel templateSource, UserViewModel templateDestination)
        {
            // Unlike GetDifference, this ignores siteUsersSelectedProperties entirely, so a stored
            // selection never narrows the result.
            List<string> result = new List<string>();

            if (templateSource.Name != templateDestination.Name)
            {
                result.Add("Name");
            }

            if (templateSource.BrowseUserInformation != templateDestination.BrowseUserInformation)
            {
                result.Add("Browse User Information");
            }

            if (templateSource.ParticipatedGroups != templateDestination.ParticipatedGroups)
            {
                result.Add("Participated Groups");
            }

            if (templateSource.AccountType != templateDestination.AccountType)
            {
                result.Add("Account Type");
            }

            if (templateSource.IsSiteAdmin != templateDestination.IsSiteAdmin)
            {
                result.Add("Is Site Admin");
            }

            if (templateSource.LoginName != templateDestination.LoginName)
            {
                result.Add("Login Name");
            }

            // The label text and order match the unfiltered branch of GetDifference, so when the
            // selection is null both methods return equal lists for the same pair of models.
            return result;
        }
    }
}
