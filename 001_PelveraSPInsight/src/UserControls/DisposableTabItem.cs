using System;
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// A tab item the main window builds inside a using block before adding it to its tab
    /// control. Disposing it ends only that block: the tab stays in its tab control with its
    /// content, and it holds nothing of its own to release.
    /// </summary>
    public class DisposableTabItem : TabItem, IDisposable
    {
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
    }
}
