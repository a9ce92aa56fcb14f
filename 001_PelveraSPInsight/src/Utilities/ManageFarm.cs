using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// The console window a farm's dialogs are owned by.
    /// </summary>
    public class ManageFarm : ManagedObject
    {
        /// <summary>The handle (IntPtr) of the application's main window, or zero without one.</summary>
        public Task<object> GetApplicationWindow()
        {
            Window window = Application.Current != null ? Application.Current.MainWindow : null;
            return Task.FromResult<object>(window != null ? new WindowInteropHelper(window).Handle : System.IntPtr.Zero);
        }
    }
}
