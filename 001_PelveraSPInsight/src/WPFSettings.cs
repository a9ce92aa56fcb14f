/*
 * Reports the primary screen's width and height in WPF device-independent units, reading current
 * system parameters on each property access.
 */
namespace Pelvera.SPInsight
{
    public class WPFSettings
    {
        public double Width
        {
            get { return System.Windows.SystemParameters.PrimaryScreenWidth; }
        }

        public double Height
        {
            get { return System.Windows.SystemParameters.PrimaryScreenHeight; }
        }
    }
}
