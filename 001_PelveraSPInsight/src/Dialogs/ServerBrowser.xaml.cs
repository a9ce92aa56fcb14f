/*
 * Holds a farm type label paired with a color string; both start null until set.
 */
using System.Windows;
namespace Pelvera.SPInsight.Dialogs
{
    public class FarmTypeClass
    {
        public FarmTypeClass()
        {
        }
        #region built-in Behavous
        public string FarmType { get; set; }
        public string Color { get; set; }
        #endregion built-in Behavous
    }
}
