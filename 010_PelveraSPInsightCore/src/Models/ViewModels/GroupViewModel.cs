/*
 * Wraps a DataModels.Group as a set of string properties for display, copying each value from the
 * group once in the constructor. The constructor tolerates a null group by leaving every property
 * null, and it writes any exception raised while copying to the shared error log and swallows it,
 * so construction does not throw to the caller. DisplayName attributes give most properties a
 * readable caption for UI components that read System.ComponentModel metadata. The static
 * siteGroupSelectedProperties list is shared by every instance and is not touched by the
 * constructor.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using System.ComponentModel;
namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class GroupViewModel
    {
       /// <summary>
       /// Because it is static, one list is shared across all GroupViewModel instances; it stays
       /// null until some caller assigns it.
       /// </summary>
       public static List<string> siteGroupSelectedProperties;

        
        /// <summary>
        /// Copies values from group in a fixed order. If an assignment throws, the catch below logs
        /// it and returns normally, which leaves the properties assigned earlier filled and the
        /// rest null, so a caller may receive a partly populated object.
        /// </summary>
        public GroupViewModel(Pelvera.SPInsight.Core.Models.DataModels.Group group)
        {
            try
            {
                // With a null group nothing is copied, and every property keeps its default value
                // of null.
                if (group != null)
                {
                   
                     Name=group.Name;
                     AllowMembersEditMembership = group.AllowMembersEditMembership;
                    AllowRequestToJoinLeave = group.AllowRequestToJoinLeave;
                     AutoAcceptRequestToJoinLeave = group.AutoAcceptRequestToJoinLeave;
                    CanCurrentUserEditMembership = group.CanCurrentUserEditMembership;
                     CanCurrentUserManageGroup = group.CanCurrentUserManageGroup;
                     CanCurrentUserViewMembership = group.CanCurrentUserViewMembership;
                     ContainsCurrentUser = group.ContainsCurrentUser;
                     Description = group.Description;
                    
                    DistributionGroupAlias = group.DistributionGroupAlias;
                    DistributionGroupEmail = group.DistributionGroupEmail;
                     DistributionGroupErrorMessage = group.DistributionGroupErrorMessage;
                     ExplicitlyContainsCurrentUser = group.ExplicitlyContainsCurrentUser;
                     IsHiddenInUI = group.IsHiddenInUI;
                    LoginName = group.LoginName;
                    
                     
                    OnlyAllowMembersViewMembership = group.OnlyAllowMembersViewMembership;
                    Owner = group.Owner;
                    ParentWeb = group.ParentWeb;
                    RequestToJoinLeaveEmailSetting = group.RequestToJoinLeaveEmailSetting;
                     Users= group.Users;
            }
               
            }
            catch(Exception ex)
            {
                // Logs the class and method name as context together with the exception; the
                // exception is not rethrown.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("GroupViewModel", "GroupViewModel", ex);
            }
        }
    
       
        public string Name
        {
            get;set;
        }
        /// <summary>
        /// DisplayName supplies the caption shown by components that read this metadata. Name,
        /// Description, Owner and Users have none, so such components fall back to the property
        /// name.
        /// </summary>
        [DisplayName("Login name")]
        public string LoginName
        {
            get;set;
        }
        [DisplayName("Group members can modify membership")]
        public string AllowMembersEditMembership
        {
            get; set;
        }
        [DisplayName("Allow request to join or leave")]
        public string AllowRequestToJoinLeave
        {
            get; set;
        }

        [DisplayName("Auto accept request to join or leave")]
        public string AutoAcceptRequestToJoinLeave
        {
            get; set;
        }


        [DisplayName("Can current user edit membership")]
        public string CanCurrentUserEditMembership
        {
            get; set;
        }
        [DisplayName("Can current user manage group")]
        public string CanCurrentUserManageGroup
        {
            get; set;
        }
        [DisplayName("Can current user view membership")]
        public string CanCurrentUserViewMembership
        {
            get; set;
        }
        [DisplayName("Contains current user")]
        public string ContainsCurrentUser
        {
            get; set;
        }
        public string Description
        {
            get; set;
        }
        [DisplayName("Distribution group alias")]
        public string DistributionGroupAlias
        {
            get; set;
        }
        [DisplayName("Email address of the distribution group")]
        public string DistributionGroupEmail
        {
            get; set;
        }
        [DisplayName("Distribution group error message")]
        public string DistributionGroupErrorMessage
        {
            get; set;
        }
        [DisplayName("Explicitly contains current user")]
        public string ExplicitlyContainsCurrentUser
        {
            get; set;
        }
        [DisplayName("Is hidden in the UI")]
        public string IsHiddenInUI
        {
            get; set;
        }

        [DisplayName("Only group members are allowed to view membership")]
        public string OnlyAllowMembersViewMembership
        {
            get; set;
        }
        public string Owner
        {
            get; set;
        }
        [DisplayName("Parent Web")]
        public string ParentWeb
        {
            get; set;
        }
        [DisplayName("Request to join or leave email setting")]
        public string RequestToJoinLeaveEmailSetting
        {
            get; set;
        }
        public string Users { get; set; }

    }
}
