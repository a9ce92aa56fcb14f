using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A permission level (role definition) seen on a scanned list.
    /// </summary>
    public partial class ListPermissionLevel
    {
        [Key]
        public int uniqueId { get; set; }
        public string BasePermissions { get; set; }
        public string Description { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public int jobId { get; set; }
        public string Name { get; set; }
        public string Order { get; set; }
        public string Type { get; set; }

        public virtual List lists { get; set; }
    }
}
