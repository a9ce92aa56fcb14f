/*
 * Combines permission-level fields such as BasePermissions, Order and Xml with group and user
 * fields for one site. Each row is recorded with the site and site-collection URLs and an integer
 * JobId. Every property except uniqueId and JobId is a string.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class BuiltInSitePermission
    {
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public int JobId { get; set; }
        public string BasePermissions { get; set; }
        public string Description { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Stored as text, so ordering rows by it puts "10" before "2"; parse it to a number first.
        /// </summary>
        public string Order { get; set; }
        public string ParentWeb { get; set; }
        public string Type { get; set; }
        public string Xml { get; set; }
        public string GroupAccountType { get; set; }
        public string GroupName { get; set; }
        public string GroupID { get; set; }
        public string GroupDescription { get; set; }
        public string GroupOwner { get; set; }
        public string GroupMember { get; set; }
        public string User { get; set; }
        public string UserAccountType { get; set; }
        public string UserName { get; set; }
        public string UserID { get; set; }
        public string UserLoginName { get; set; }
        public string UserMember { get; set; }
    }
}
