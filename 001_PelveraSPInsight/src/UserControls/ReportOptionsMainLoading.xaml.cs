/*
 * Code-behind whose constructor only loads the control's markup-defined content through
 * InitializeComponent.
 */
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for ReportOptionsMainLoading.xaml
    /// </summary>
    public partial class ReportOptionsMainLoading : UserControl
    {
        public ReportOptionsMainLoading()
        {
            InitializeComponent();
        }
    }
}
