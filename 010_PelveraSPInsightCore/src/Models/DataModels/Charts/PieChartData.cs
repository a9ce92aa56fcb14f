/*
 * Pairs a web application name and remaining size with a site collection name and current size as
 * doubles, keyed by Id and grouped by jobID.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.Charts
{
    public class PieChartData
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public string WebApplicationName
        {
            get;
            set;
        }
        /// <summary>
        /// Both sizes are doubles; the class fixes no unit and does not check that either is
        /// non-negative.
        /// </summary>
        public double WebApplicationRemainingSize
        {
            get;
            set;
        }
        public double CurrectSiteCollectionSize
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
