// Stands in for the maker's Pelvera.Windows.Application.UI.ProcessStatusUpdater (status of a long process shown to the user).
using System;

namespace Pelvera.Windows.Application.UI
{
    /// <summary>Raised when the process the updater reports on starts.</summary>
    public partial class ProcessStartEventArgs : EventArgs
    {
    }

    /// <summary>
    /// Holds the status of a long process (text, progress style, cancellability) for the window
    /// that shows it. ProcessStart is offered to the callers' handlers; no caller starts a
    /// process through the updater, so nothing raises it.
    /// </summary>
    public partial class ProcessStatusUpdater
    {
        public ProcessStatusUpdater(bool canCancel)
        {
            CanCancel = canCancel;
            ShowProgressBar = true;
        }

        public event EventHandler<ProcessStartEventArgs> ProcessStart;

        public bool MarqueeStyle { get; set; }

        public bool CanCancel { get; set; }

        public bool ShowProgressBar { get; set; }

        /// <summary>The last status text reported.</summary>
        public string StatusText { get; private set; }

        public void OnProcessStatusUpdate(string statusText)
        {
            StatusText = statusText;
        }
    }
}
