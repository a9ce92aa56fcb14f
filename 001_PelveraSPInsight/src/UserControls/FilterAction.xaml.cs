using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for FilterAction.xaml
    /// </summary>
    public partial class FilterAction : UserControl
    {
        public FilterAction()
        {
            // Loads the filter action XAML; named elements are null before this call.
            InitializeComponent();
        }
    }
}
