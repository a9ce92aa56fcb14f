/*
 * Closes whichever container hosts this button when it is clicked, with ParentType choosing the
 * container. A value of 0 closes the enclosing TabItem through IActions. Values 1 and 4 walk up
 * the logical parents to a Window and close it. Any other value hides the enclosing Popup.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Pelvera.SPInsight.Models;


namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for CloseButton.xaml
    /// </summary>
    public partial class CloseButton : UserControl
    {
        /// <summary>
        /// Set only by the IActions constructor, so ParentType 0 needs that constructor.
        /// </summary>
        IActions action;
        /// <summary>
        /// Defaults to 0, the tab case.
        /// </summary>
        public int _parentType;
        

        public CloseButton()
        {
            InitializeComponent();
        }


        public CloseButton(IActions action)
        {
            InitializeComponent();
            this.action = action;
            // Draws the glyph 8 wide in dark red on a 16 by 16 button.
            path.Width = 8;
            path.Fill = Brushes.DarkRed;
            button.Width = 16;
            button.Height = 16;
        }

        void Button_Click(object sender, EventArgs e)
        {
           
        }

        public int ParentType
        {
            get { return _parentType; }
            set { _parentType = value; }
        }

        private void Click_Event(object sender, RoutedEventArgs e)
        {
           

            if (this.ParentType == 0)
            {
                var menuItem = (LogicalParentFinder.FindLogicalParent<TabItem>(this));
                action.CloseTab(menuItem, true);
            }           
            else if (this.ParentType == 1)
            {
                 // Finds a DockPanel above this control's parent, then the Window above that
                 // panel's parent.
                 var dockpanel =  (LogicalParentFinder.FindLogicalParent<DockPanel>(this.Parent));
                 var window = (LogicalParentFinder.FindLogicalParent<Window>(dockpanel.Parent));
                 if (window is ConfirmClose)
                 {
                     // Result is set to No before Close, so a ConfirmClose window holds No when it
                     // closes.
                     ConfirmClose res = (ConfirmClose)window;
                     res.Result = MessageBoxResult.No;
                 }
                 window.Close();
            }

            else if (this.ParentType == 4)
            {
                // Same walk as case 1 but through a Grid, and no result is set.
                var grid = (LogicalParentFinder.FindLogicalParent<Grid>(this.Parent));
                var window = (LogicalParentFinder.FindLogicalParent<Window>(grid.Parent));
                
                window.Close();
            }

            else 
            {
                // Any other value, such as 2 or 3, hides the enclosing Popup by clearing IsOpen.
                var popupMenu = (LogicalParentFinder.FindLogicalParent<Popup>(this));
                popupMenu.IsOpen = false;

            }
        }


        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
