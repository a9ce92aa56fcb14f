/*
 * Startup splash window that closes itself after a delay. The constructor starts a two-second
 * timer, passes the window to App.StartUpCheck, shows the product version, and then marks the
 * window as loaded. Only after that flag is set does a timer tick stop the timer and close the
 * window with a true DialogResult. The IStartUp.Close path closes it instead with a false result.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using System.Timers;
using Timer = System.Timers.Timer;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Properties;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for SPInsightStartUp.xaml
    /// </summary>
    public partial class SPInsightStartUp : Window, IStartUp, IDisposable
    {
        #region Variable Decleration
        /// <summary>
        /// Raises Elapsed on a thread-pool thread rather than the UI thread, so the handler has to
        /// go through the Dispatcher.
        /// </summary>
        private Timer dowTimer;
        /// <summary>
        /// Read from the timer thread; it gates whether a tick may close the window.
        /// </summary>
        private bool isWindowLoaded = false;
        #endregion

        #region Constructor
        public SPInsightStartUp()
        {
            InitializeComponent();
            this.dowTimer = new Timer(2000);
            this.dowTimer.Elapsed += new ElapsedEventHandler(HandleTimerElapsed);
            // The timer starts before StartUpCheck and can tick while it runs. With the default
            // AutoReset, a tick that sees the flag still false does nothing and the next tick two
            // seconds later tries again.
            dowTimer.Start();
            App.StartUpCheck(this);
            lbDowInfoProductVersion.Text = Product.Version;
            isWindowLoaded = true;
        }

        #region dow Process Messages

        public void HandleTimerElapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                if (isWindowLoaded)
                {
                    this.dowTimer.Stop();
                    // Invoke blocks the timer thread until the UI thread has set the result and
                    // closed the window. Any exception it rethrows is swallowed by the empty
                    // catch.
                    this.Dispatcher.Invoke((Action) (() =>
                    {
                        DialogResult = true;
                        this.Close();
                    }));
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion
        #endregion

        #region Event
        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                DragMove();
            }
            catch (Exception)
            {

            }

        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
        }

        #endregion

        #region IStartUp Members
        void IStartUp.Close()
        {
            // A false result distinguishes this close from the timer's, which sets true.
            DialogResult = false;
            this.Close();
        }

        void IStartUp.UpdateUI(string dllName)
        {
        }

        void IStartUp.UpdateLicenceUI(string status, string licenseType, string licensedTo)
        {
        }
        #endregion

        public void Dispose()
        {
        }
    }
}
