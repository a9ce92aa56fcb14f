using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Pelvera.SPInsight.UserControls
{
    public partial class ReportMessageBox : System.Windows.Window
    {

        /// <summary>
        /// Starts as Yes; both the button click and the Escape key set it to OK before closing.
        /// </summary>
        MessageBoxResult messageBoxResult =  MessageBoxResult.Yes;

        public ReportMessageBox( )
        {
            InitializeComponent();
        }


        private void Button_Click( object sender, RoutedEventArgs e )
        {
            this.messageBoxResult = MessageBoxResult.OK;
            Close();
        }

        /// <summary>
        /// Lets the user drag the window by its border, since DragMove only works while the left
        /// mouse button is held down.
        /// </summary>
        private void border_MouseLeftButtonDown( object sender, MouseButtonEventArgs e )
        {
            DragMove();
        }

        private void Button_KeyDown(object sender, KeyEventArgs e)
        {
            // Escape gives the same result as clicking the button; other keys are ignored.
            if (e.Key == Key.Escape)
            {
                this.messageBoxResult = MessageBoxResult.OK;
                Close();
            }
        }
    }
}
