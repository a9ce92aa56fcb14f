/*
 * One point of a line chart: an hours label as text and an integer hits count, with an Id key and
 * a jobID that groups the points of one run.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.Charts
{
    public class LineChartData
    {
        [Key]
        public int Id
        {
            get;
            set;
        }
        public string hours
        {
            get;
            set;
        }
        public int hits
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
