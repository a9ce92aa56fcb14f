/*
 * Records one permission assignment on a Web: the principal's name, type, account type and
 * permission level, tagged with a JobId and linked to the Web through the webs property.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SitePermission
    {
        [Key]
        public int uniqueId { get; set; }

        public Int32 JobId { get; set; }

        public string Name { get; set; }
        public string Type { get; set; }
        public string AccountType { get; set; }
        public string GroupDescription { get; set; }
        public string PermissionLevel { get; set; }
        public string Id { get; set; }
        public string UniqueAncestor { get; set; }


        public virtual Web webs { get; set; }
    }
}
