/*
 * Holds one site collection's quota figures for a pie chart, keyed by id and grouped by jobID.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.Charts
{
    public class PieChartDataForQuota
    {
        [Key]
        public int id
        {
            get;
            set;
        }
        /// <summary>
        /// Typed as bool while AllocatedQuota and UsedQuota are strings, so a chart must parse
        /// those before computing proportions.
        /// </summary>
        public bool IsQuotaAllocated
        {
            get;
            set;
        }
        public string AllocatedQuota
        {
            get;
            set;
        }
        public string UsedQuota
        {
            get;
            set;
        }
        public string SiteCollectionName
        {
            get;
            set;
        }
        public int jobID
        {
            get;
            set;
        }
    }
}
