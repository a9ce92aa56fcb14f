/*
 * Describes one permission level defined on a web for a job, with its base permissions, order and
 * type held as strings and a link to the owning Web.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebPermissionLevel
    {
        [Key]
        public int uniqueId { get; set; }
        public int jobId { get; set; }

        public string BasePermissions { get; set; }
        public string Description { get; set; }
        public string Hidden { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Order { get; set; }
        public string Type { get; set; }
        public virtual Web webs { get; set; }
    }
}
