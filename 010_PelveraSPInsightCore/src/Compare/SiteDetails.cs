/*
 * Entity row recording a task's name, type, job id and start time under a uniqueId key.
 */
using System;
using System.Data.Entity.ModelConfiguration.Conventions;

namespace Pelvera.SPInsight.Core.Compare
{
    public class SiteDetails
    {
        [System.ComponentModel.DataAnnotations.Key]
        public int uniqueId { get; set; }
        public string TaskName { get; set; }
        public string TaskType { get; set; }
        public Int32 JobId { get; set; }
        /// <summary>
        /// Held as text, so sorting or comparing follows string order rather than time order.
        /// </summary>
        public string StartTime { get; set; }
    }
}
