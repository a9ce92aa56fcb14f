/*
 * Code-behind for the Compare control; its constructor only loads the XAML layout.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for Compare.xaml
    /// </summary>
    public partial class Compare : UserControl
    {
        

        public Compare()
        {
            
            InitializeComponent();
        }

    }

   
}
