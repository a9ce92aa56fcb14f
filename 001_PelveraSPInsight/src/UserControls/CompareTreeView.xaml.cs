/*
 * Code-behind for a tree view control whose layout comes from its XAML. The constructor loads that
 * layout, and the expand, double-click and selection handlers are empty, so those events do
 * nothing here.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using Pelvera.SPInsight.Models;
using System.Windows.Input;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for CompareTreeView.xaml
    /// </summary>
    public partial class CompareTreeView : UserControl
    {
        
        public CompareTreeView()
        {
            
            InitializeComponent();
        }

        private void TreeView_Expanded(object sender, RoutedEventArgs e)
        {
        }

        private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        
        }

        private void TreeView_Selected(object sender, RoutedEventArgs e)
        {
           
        }

        

    }

   
}
