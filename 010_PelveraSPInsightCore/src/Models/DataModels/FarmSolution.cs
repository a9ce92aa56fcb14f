using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A solution package deployed in a scanned farm.
    /// </summary>
    public partial class FarmSolution
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string Deployed { get; set; }
        public string DeployedServers { get; set; }
        public string DeployedServersCount { get; set; }
        public string DeployedWebApplicationsCount { get; set; }
        public string DeploymentState { get; set; }
        public string DisplayName { get; set; }
        public Guid Id { get; set; }
        public string IsWebPartPackage { get; set; }
        public string JobExist { get; set; }
        public string JobStatus { get; set; }
        public string LanguagePacksCount { get; set; }
        public string LastOperationDetails { get; set; }
        public string LastOperationEndTime { get; set; }
        public string LastOperationResult { get; set; }
        public string Name { get; set; }
        public Guid SolutionId { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }

        public virtual Farm Farm { get; set; }
    }
}
