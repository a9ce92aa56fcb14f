using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A permission entry (user or group with its level) on a scanned list.
    /// </summary>
    public partial class ListPermission
    {
        [Key]
        public int uniqueId { get; set; }
        public string AccountType { get; set; }
        public string GroupDescription { get; set; }
        public string Id { get; set; }
        public int JobId { get; set; }
        public string Name { get; set; }
        public string PermissionLevel { get; set; }
        public string Type { get; set; }
        public string UniqueAncestor { get; set; }

        public virtual List lists { get; set; }
    }
}
