using System.Windows;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// The main window's base: Home, the window App shows, derives from it; its other pieces
    /// (MainWindow.xaml.cs, .2-.7, .Join, .Elements) hold what it does.
    /// </summary>
    public partial class MainWindow : Window
    {
    }
}
