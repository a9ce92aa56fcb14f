/*
 * Pairs one user or group with an object it can reach. It holds their display name and email, the
 * object's URL, title and type strings, the source of the inherited permissions, the permission
 * levels as one string, and jobId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportEffectivePermissionsOfUsers
    {
        [Key]
        public int Id { get; set; }
        public string UserOrGroup { get; set; }
        public string DisplayName { get; set; }
        public string EmailAddress { get; set; }
        public string URL { get; set; }
        public string Title { get; set; }
        public string ItemType { get; set; }
        public string AccountType { get; set; }
        public string PermissionInheritedFrom { get; set; }
        public string permissionLevels { get; set; }
        public string Description { get; set; }
        public string ObjectType { get; set; }
        public int jobId { get; set; }
    }
}
