using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A SharePoint group of a scanned web.
    /// </summary>
    public partial class Group
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string AllowMembersEditMembership { get; set; }
        public string AllowRequestToJoinLeave { get; set; }
        public string AutoAcceptRequestToJoinLeave { get; set; }
        public string CanCurrentUserEditMembership { get; set; }
        public string CanCurrentUserManageGroup { get; set; }
        public string CanCurrentUserViewMembership { get; set; }
        public string ContainsCurrentUser { get; set; }
        public string Description { get; set; }
        public string DistributionGroupAlias { get; set; }
        public string DistributionGroupEmail { get; set; }
        public string DistributionGroupErrorMessage { get; set; }
        public string ExplicitlyContainsCurrentUser { get; set; }
        public string ID { get; set; }
        public string IsHiddenInUI { get; set; }
        public string LoginName { get; set; }
        public string Name { get; set; }
        public string OnlyAllowMembersViewMembership { get; set; }
        public string Owner { get; set; }
        public string ParentWeb { get; set; }
        public string RequestToJoinLeaveEmailSetting { get; set; }
        public string Users { get; set; }

        public virtual Web Web { get; set; }
    }
}
