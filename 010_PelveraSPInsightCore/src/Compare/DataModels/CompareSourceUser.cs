/*
 * Source-side user record scoped to a site, keyed by uniqueId and tagged with jobId. It stores the
 * user's id, unique id and name and links to target-side users through TargetedUsers.
 */
using System.Collections.Generic;
using System.Data.Entity.ModelConfiguration;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace Pelvera.SPInsight.Core.Compare.DataModels
{
    public class CompareSourceUser
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }
        public int SiteUniqueId { get; set; }
        public string SiteId { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string Url { get; set; }
        public string UserId { get; set; }
        public int UserUniqueId { get; set; }
        public string UserName { get; set; }
        public virtual List<CompareTargetUser> TargetedUsers { get; set; }
    }
}
