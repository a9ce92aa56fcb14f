// Stands in for the Ribbon for WPF 2010 controls (Microsoft.Windows.Controls.Ribbon) that the
// program's main window names; each is the .NET Framework ribbon control of the same name.
namespace Microsoft.Windows.Controls.Ribbon
{
    public partial class Ribbon : System.Windows.Controls.Ribbon.Ribbon
    {
    }

    public partial class RibbonTab : System.Windows.Controls.Ribbon.RibbonTab
    {
    }

    public partial class RibbonGroup : System.Windows.Controls.Ribbon.RibbonGroup
    {
    }

    public partial class RibbonButton : System.Windows.Controls.Ribbon.RibbonButton
    {
    }
}
