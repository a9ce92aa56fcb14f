using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for Block.xaml
    /// </summary>
    public partial class Block : UserControl
    {
        public Block()
        {
            // Builds the visual tree from Block.xaml; named elements are null before this.
            InitializeComponent();
        }
    }
}
