/*
 * WPF dialog that hosts a FilterOptions page in a frame for a given ViewResult. On load it
 * navigates the frame to a FilterOptions page, building a new one unless the view result reports a
 * back click. Closing is cancelled and the window hidden instead, so one instance can be shown
 * again, and the close button resets the view result's canOpenFilter flag.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using Pelvera.SPInsight.Pages;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Dialogs
{
    /// <summary>
    /// Interaction logic for FilterWindow.xaml
    /// </summary>
    public partial class FilterWindow : Window
    {
        public ViewResult _viewResult;
        /// <summary>
        /// Kept across hides, so the earlier page and its state are reused when isBackClick is
        /// true.
        /// </summary>
        FilterOptions filterOptions;
        public FilterWindow()
        {
            InitializeComponent();
        }
        public FilterWindow(ViewResult viewResult)
        {
            InitializeComponent();
            this._viewResult = viewResult;
            closeButton.button.Click += Part_Close_Click;
        }

        private void Part_Close_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Tells the result view the filter window was closed, as the filter page's OK and
                // Cancel do, so its filter button opens the window again.
                _viewResult.canOpenFilter = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterWindow", "Part_Close_Click()", ex.Message);
            }
        }

        private void FilterWindow_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // A new page is made only when this is not a back click; otherwise the page from
                // the last load is reused.
                if (!_viewResult.isBackClick)
                    filterOptions = new FilterOptions(_viewResult, this);
                ViewResultPageFrame.Navigate(filterOptions);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterWindow", "FilterWindow_Loaded", ex.Message);
            }
        }

        private void DragWindow(object sender, MouseButtonEventArgs e)
        {
            DragMove();
        }

        private void FilterWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                // Resets Window's private _isClosing flag, because WPF refuses to change
                // visibility while a close is in progress, so Hide would throw. If the field is
                // missing, SetValue throws before Cancel is set, so the exception is logged and
                // the window closes.
                typeof(Window).GetField("_isClosing", System.Reflection.BindingFlags.NonPublic
                                       | System.Reflection.BindingFlags.Instance)
                            .SetValue(this, false);
                e.Cancel = true;
                this.Hide();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterWindow", "FilterWindow_Closing", ex.Message);
            }
        }

        private void HelpButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var activeWindow = System.Windows.Application.Current.MainWindow;
                // The help file is looked up in the folder of the running executable.
                var helpffilePath = Path.Combine(Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
                // When the file is absent, the click does nothing.
                if (File.Exists(helpffilePath))
                {
                    System.Windows.Forms.Help.ShowHelp(null, helpffilePath, "/configuration/filter-data.htm");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterWindow", "HelpButton_Click", ex.Message);
            }
        }
    }
}
