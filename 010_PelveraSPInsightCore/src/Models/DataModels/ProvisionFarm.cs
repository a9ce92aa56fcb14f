/*
 * Entity for a provisioned farm with name, GUID and version. Through virtual collections, it owns
 * its agents and web applications, which point back through their Farm properties.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ProvisionFarm
    {
        [Key]
        public int Id { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// The GUID sits beside the int key Id; only Id is the primary key.
        /// </summary>
        public Guid UniqueId { get; set; }
        public string Version { get; set; }
        public virtual List<ProvisionAgent> ProvisionAgents { get; set; }
        public virtual List<ProvisionWebApplication> ProvisionWebApplications { get; set; }
    }
}
