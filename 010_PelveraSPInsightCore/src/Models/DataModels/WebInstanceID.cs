/*
 * Records a numeric instance ID against a URL for one job, keyed by the integer Id.
 */
using System.Web;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebInstanceID
    {
        [Key]
        public int Id { get; set; }
        public string URL { get; set; }
        public long InstanceID { get; set; }
        public int jobID { get; set; }
    }
}
