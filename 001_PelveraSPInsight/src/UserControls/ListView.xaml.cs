using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for ListView.xaml
    /// </summary>
    public partial class ListView : UserControl
    {
        public ListView()
        {
            // InitializeComponent loads the XAML layout; without it the control renders empty.
            this.InitializeComponent();
        }
    }
}
