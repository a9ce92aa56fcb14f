/*
 * Shows a modal progress window that runs a supplied export action on a background thread, and
 * lets that action report back through status, message, progress and spinner calls.
 * ShowDialog(Action) stores the action and then blocks in the modal loop. When the content first
 * renders, the action starts on the thread pool. The reporting methods may be called from any
 * thread, because each one posts its UI update to the dispatcher. The Cancel button and the Escape
 * key both cancel the shared CancellationTokenSource, which the export code can watch; only the
 * button also closes the window.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for ProgressStatusDialog.xaml
    /// </summary>
    public partial class ProgressStatusDialog : Window, IDisposable, Core.Exporting.IStatusIndicator
    {
        #region Private fields

        string fileName;
        public Guid uniqueIdentifier;
        string exportDisplayName;
        public string guid;
        public int selectedType;
        public string level;
        public int scope;
        int _selectedScope;
        public Core.Exporting.ExportType exportType;
        public bool nodeHasChildren = false;
        public bool openworkbook = false;
        public Core.SPTreeNodeType nodeType;
        public int? uniqueId = null;

        /// <summary>
        /// The constructor creates a default source, so CancelAction has something to cancel unless
        /// a caller replaces it with null through Cts or CancellationTokenSource(...).
        /// </summary>
        CancellationTokenSource m_cancellationTokenSource = null;
        Action exportOperation;
        /// <summary>
        /// This flag makes the export action start only once, even if ContentRendered fires again.
        /// </summary>
        bool m_hasBeenShown;
        #endregion
        #region Constructor
        /// <summary>
        /// Initializes a new instance of the ProgressStatusDialog class.
        /// </summary>
        public ProgressStatusDialog()
        {
            InitializeComponent();
            this.m_cancellationTokenSource = new CancellationTokenSource();
        }
        #endregion
        #region Properties
        /// <summary>
        /// Gets or sets the cancellation token source.
        /// </summary>
        public CancellationTokenSource Cts
        {
            get { return this.m_cancellationTokenSource; }
            set { this.m_cancellationTokenSource = value; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Show the Operation dialog.
        /// </summary>
        /// <param name="exportOperation">Action to perform after showing the dialog.</param>
        public void ShowDialog(Action exportOperation)
        {
            // The dialog gets an owner only when the main window is a Home; otherwise it opens
            // with no owner.
            Home windowInstance = ((System.Windows.Application.Current.MainWindow as Home));
            if (windowInstance != null)
            {
                this.Owner = windowInstance;
            }

            // The action must be stored before the modal ShowDialog call, because
            // OnContentRendered reads it during the modal loop.
            this.exportOperation = exportOperation;
            // This call blocks the caller until the window closes, while the export runs on
            // another thread.
            this.ShowDialog();
        }
        /// <summary>
        /// Closes the Operation dialog.
        /// </summary>
        public async void CloseDialog()
        {
            // Close is posted to the application dispatcher, so this can be called from the export
            // thread.
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(CloseWindow));
        }

        /// <summary>
        /// ContentRendered event handler.
        /// Calls the associated exportOperation Action
        /// </summary>
        /// <param name="e"></param>
        protected override async void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);

            if (this.m_hasBeenShown == false)
            {
                // To avoid blocking the UI, run on a seperate thread
                this.m_hasBeenShown = true;
                // Task.Run moves the export off the UI thread, so the dispatcher stays free to
                // process the updates the export posts back.
                await Task.Run(() => this.exportOperation());
            }
        }

        /// <summary>
        /// This does the same thing as the Cts setter: it replaces the source that CancelAction
        /// cancels.
        /// </summary>
        public void CancellationTokenSource(CancellationTokenSource _cts)
        {
            m_cancellationTokenSource = _cts;
        }
        /// <summary>
        /// Appends a message to the dialog.
        /// </summary>
        /// <param name="message">Message to append.</param>
        public async void Message(string message)
        {
            try
            {
                // If called off the UI thread, the method re-posts itself with the same text
                // through InvokeDelegate. It then queues a separate scroll-to-end.
                if (!this.operationMessages.Dispatcher.CheckAccess())
                {
                    await this.operationMessages.Dispatcher.BeginInvoke(new InvokeDelegate(Message), message);
                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => this.operationMessages.ScrollToEnd()));
                }
                else
                {
                    // On the UI thread the append and scroll are still queued rather than run
                    // inline, so they keep their order with other posted updates.
                    void action()
                    {
                        this.operationMessages.AppendText(message);
                        this.operationMessages.ScrollToEnd();
                    }

                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
                }
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Sets the Circular Progress Action.
        /// </summary>
        /// <param name="IsVisible">Whether the circular progress bar is shown.</param>
        public async void CircularProgressAction(bool IsVisible)
        {
            void action()
            {
                if (IsVisible)
                    CircularProgressBar.Visibility = Visibility.Visible;
                else
                    CircularProgressBar.Visibility = Visibility.Collapsed;
            }

            // This is always posted to the dispatcher, so the export thread can call it directly.
            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
        }
        /// <summary>
        /// Sets the status of the dialog.
        /// </summary>
        /// <param name="status">Status string to use.</param>
        public async void Action(string status)
        {
            try
            {
                // Uses the same marshalling pattern as Message: a call from the wrong thread
                // re-posts itself, then the label update is queued.
                if (!this.labelStatus.Dispatcher.CheckAccess())
                {
                    await this.labelStatus.Dispatcher.BeginInvoke(new InvokeDelegate(Action), status);
                }
                else
                {
                    void action()
                    {
                        this.labelStatus.Content = status;
                    }

                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
                }
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Sets the progress status of the dialog.
        /// </summary>
        /// <param name="percentageCompleted">Progress value to use.</param>
        public async void OverallProgressValue(int percentageCompleted)
        {
            try
            {
                // Marshals to the UI thread the same way; the value is assigned to the bar
                // unchanged.
                if (!this.progressBar.Dispatcher.CheckAccess())
                {
                    await this.progressBar.Dispatcher.BeginInvoke(new ProgressDelegate(OverallProgressValue), percentageCompleted);
                }
                else
                {
                    void action()
                    {
                        this.progressBar.Value = percentageCompleted;
                    }

                    await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
                }
            }
            catch (Exception ex)
            {
            }
        }
        #region IDisposable Members
        /// <summary>
        /// Dispose method to dispose the resources of the instance of the object.
        /// </summary>
        void IDisposable.Dispose()
        {
        }
        #endregion
        #endregion
        # region Events Implementation
        /// <summary>
        /// Click event handler to stop the current thread.
        /// </summary>
        /// <param name="sender">The button.</param>
        /// <param name="e">The mouse event arguments.</param>
        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {

            // CancelAction posts its update before CloseDialog posts Close. Both go to the same
            // dispatcher, so the cancellation runs before the window closes.
            CancelAction();
            CloseDialog();
        }

        private async void Window_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            void action()
            {
                // Escape cancels the export but leaves the window open, unlike the Cancel button.
                if (e.Key == System.Windows.Input.Key.Escape)
                {
                    CancelAction();
                }
            }

            await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
        }
        #endregion

        private async void CancelAction()
        {
            try
            {
                void action()
                {
                    // Sets the bar to 100, so a cancelled run shows a full bar along with the
                    // cancelled status.
                    this.labelStatus.Content = "Export Cancelled";
                    this.progressBar.Value = 100;
                    if (this.m_cancellationTokenSource != null)
                    {
                        // This cancels the shared token; the export code must check the token for
                        // the cancel to stop its work.
                        this.m_cancellationTokenSource.Cancel();
                    }
                }

                await System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(action));
            }
            catch (Exception ae)
            {
                // Failures are logged with the click handler's name, since that handler is the
                // main caller.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ProgressStatus", "cancelButton_Click", ae);
            }
        }

        void CloseWindow()
        {
            this.Close();
        }

        /// <summary>
        /// Matches Message and Action(string), so those methods can re-post themselves onto the
        /// dispatcher.
        /// </summary>
        public delegate void InvokeDelegate(string status);
        /// <summary>
        /// Matches OverallProgressValue so it can re-post itself with the int value.
        /// </summary>
        public delegate void ProgressDelegate(int progressvalue);
    }
}
