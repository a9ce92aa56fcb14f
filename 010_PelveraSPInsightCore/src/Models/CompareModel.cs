/*
 * Static, process-wide flags; the public _canAdd field and the CanAdd property store separate
 * values.
 */
namespace Pelvera.SPInsight.Core.Models
{
    public static class CompareModel
    {        
        public static bool _canAdd;
        public static bool CanAdd
        {
            get;
            set;
        }              
    }
}
