/*
 * Defines a user entity attached to a web, holding name, login, email, account type, groups and
 * admin flag as strings.
 */
using System;


using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class User
    {
        public String Name { get; set; }
        public String BrowseUserInformation { get; set; }
        public String ParticipatedGroups { get; set; }
        public String AccountType { get; set; }
        public String IsSiteAdmin { get; set; }
        public String LoginName { get; set; }
        public String Email { get; set; }
        /// <summary>
        /// The key is the int uniqueId, not the string ID, so ID values can repeat across rows.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public String ID { get; set; }
        /// <summary>
        /// Pairs with Web.WebUsers, giving each user a reference back to its web.
        /// </summary>
        public virtual Web Web { get; set; }
    }
}
