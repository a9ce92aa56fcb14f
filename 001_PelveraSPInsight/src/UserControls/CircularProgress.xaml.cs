using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for CircularProgress.xaml
    /// </summary>
    public partial class CircularProgress : UserControl
    {
        public CircularProgress()
        {
            // Loads the spinner's XAML; named elements are null before this call.
            InitializeComponent();
        }
    }
}
