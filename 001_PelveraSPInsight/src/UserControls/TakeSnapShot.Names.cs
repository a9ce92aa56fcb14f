using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// The shell's name for the wizard's title (txtTitle), which it sets to "Edit Task" when it
    /// opens a saved snapshot task.
    /// </summary>
    public partial class TakeSnapShot
    {
        internal TextBlock btnTask { get { return txtTitle; } }
    }
}
