namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Group view model extension: the properties in which two captures of a site group differ.
    /// </summary>
    public static class GroupViewModelExtension
    {
        /// <summary>
        /// Get Difference
        /// </summary>
        /// <param name="groupSource">Group of the primary capture</param>
        /// <param name="groupDestination">Group of the compared capture</param>
        /// <returns>The labels of the differing properties, in a fixed order; when a selection of
        /// group properties is set, only the selected ones are compared.</returns>
        public static List<string> GetDifference(this GroupViewModel groupSource, GroupViewModel groupDestination)
        {
            List<string> result = new List<string>();
            Compare(result, "Name", "Name", groupSource.Name, groupDestination.Name);
            Compare(result, "LoginName", "Login Name", groupSource.LoginName, groupDestination.LoginName);
            Compare(result, "AllowMembersEditMembership", "Allow Members Edit Membership", groupSource.AllowMembersEditMembership, groupDestination.AllowMembersEditMembership);
            Compare(result, "AllowRequestToJoinLeave", "Allow Request To Join Leave", groupSource.AllowRequestToJoinLeave, groupDestination.AllowRequestToJoinLeave);
            Compare(result, "AutoAcceptRequestToJoinLeave", "Auto Accept Request To Join Leave", groupSource.AutoAcceptRequestToJoinLeave, groupDestination.AutoAcceptRequestToJoinLeave);
            Compare(result, "CanCurrentUserEditMembership", "Can Current User Edit Membership", groupSource.CanCurrentUserEditMembership, groupDestination.CanCurrentUserEditMembership);
            Compare(result, "CanCurrentUserManageGroup", "Can Current User Manage Group", groupSource.CanCurrentUserManageGroup, groupDestination.CanCurrentUserManageGroup);
            Compare(result, "CanCurrentUserViewMembership", "Can Current User View Membership", groupSource.CanCurrentUserViewMembership, groupDestination.CanCurrentUserViewMembership);
            Compare(result, "ContainsCurrentUser", "Contains Current User", groupSource.ContainsCurrentUser, groupDestination.ContainsCurrentUser);
            Compare(result, "Description", "Description", groupSource.Description, groupDestination.Description);
            Compare(result, "DistributionGroupAlias", "Distribution Group Alias", groupSource.DistributionGroupAlias, groupDestination.DistributionGroupAlias);
            Compare(result, "DistributionGroupEmail", "Distribution Group Email", groupSource.DistributionGroupEmail, groupDestination.DistributionGroupEmail);
            Compare(result, "DistributionGroupErrorMessage", "Distribution Group Error Message", groupSource.DistributionGroupErrorMessage, groupDestination.DistributionGroupErrorMessage);
            Compare(result, "ExplicitlyContainsCurrentUser", "Explicitly Contains Current User", groupSource.ExplicitlyContainsCurrentUser, groupDestination.ExplicitlyContainsCurrentUser);
            Compare(result, "IsHiddenInUI", "Is Hidden In UI", groupSource.IsHiddenInUI, groupDestination.IsHiddenInUI);
            Compare(result, "OnlyAllowMembersViewMembership", "Only Allow Members View Membership", groupSource.OnlyAllowMembersViewMembership, groupDestination.OnlyAllowMembersViewMembership);
            Compare(result, "Owner", "Owner", groupSource.Owner, groupDestination.Owner);
            Compare(result, "ParentWeb", "Parent Web", groupSource.ParentWeb, groupDestination.ParentWeb);
            Compare(result, "RequestToJoinLeaveEmailSetting", "Request To Join Leave Email Setting", groupSource.RequestToJoinLeaveEmailSetting, groupDestination.RequestToJoinLeaveEmailSetting);
            Compare(result, "Users", "Users", groupSource.Users, groupDestination.Users);
            return result;
        }

        private static void Compare(List<string> result, string property, string label, string source, string destination)
        {
            if (GroupViewModel.siteGroupSelectedProperties != null && !GroupViewModel.siteGroupSelectedProperties.Contains(property))
            {
                return;
            }

            if (!string.Equals(source, destination, StringComparison.Ordinal))
            {
                result.Add(label);
            }
        }
    }
}
