/*
 * Holds one solution package record tied to a site collection: text details plus two Guid values,
 * stored as an entity with an integer primary key and a navigation reference to its
 * SiteCollection.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class SiteCollectionSolution
    {
        /// <summary>
        /// [Key] makes uniqueId the primary key, so the Guid Id and SolutionId are ordinary columns
        /// that the table does not force to be unique.
        /// </summary>
        [Key]
        public int uniqueId { get; set; }
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string Deployed { get; set; }
        /// <summary>
        /// Counts, flags and times in this class are strings, so sorting them compares text: "9"
        /// orders after "10".
        /// </summary>
        public string DeployedServersCount { get; set; }
        public string DeployedServers { get; set; }
        public string DeployedWebApplicationsCount { get; set; }
        public string DeploymentState { get; set; }
        public string IsWebPartPackage { get; set; }
        public string JobExist { get; set; }
        public string JobStatus { get; set; }
        public string LanguagePacksCount { get; set; }
        public string LastOperationDetails { get; set; }
        public string LastOperationEndTime { get; set; }
        public string LastOperationResult { get; set; }
        public string Status { get; set; }
        public string TypeName { get; set; }
        public string Version { get; set; }
        public Guid SolutionId { get; set; }
      




        public virtual SiteCollection SiteCollection { get; set; }
    }
}
