/*
 * Entity for one provisioning agent: its agent id, server, port, farm type and license type. Each
 * agent links to the farm it belongs to.
 */
using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ProvisionAgent
    {
        [Key]
        public int Id { get; set; }
        public string AgentId { get; set; }
        public string ServerName { get; set; }
        public string Port { get; set; }
        public string FarmType { get; set; }
        public int LicenseType { get; set; }
        /// <summary>
        /// Virtual navigation to the owning farm, lazy-loaded by Entity Framework.
        /// </summary>
        public virtual ProvisionFarm Farm { get; set; }
    }
}
