/*
 * Handles the controls of the report result page. Column widths are shared out evenly across the
 * list width. The page-limit and current-page boxes accept only digits. F11 or the full-screen
 * buttons toggle the main window's menu column, and other buttons lead to other pages of the main
 * window's context page. The page also shows the record count, row range and page count. Keyboard
 * and right-click pastes share pastePending and pageTextBeforePaste: a preview handler saves the
 * box text and sets the flag, then the box's next TextChanged puts back the saved text if the new
 * text is not an int. dtResult and pageCount are static, so every ViewResult instance shares them.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using System.Windows.Threading;
using Pelvera.SPInsight.Core.Models;
using System.ServiceModel;
using System.Text.RegularExpressions;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Xml.XPath;
using System.ComponentModel;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        /// <summary>
        /// Holds the Data Table
        /// </summary>
        private static DataTable dtResult = new DataTable("Result");
        /// <summary>
        /// Kept as a double so UpdatePageCount can round a fractional page count up with
        /// Math.Ceiling.
        /// </summary>
        private static double pageCount = 0;
        /// <summary>
        /// Registered with no metadata, so the int property has no change callback.
        /// </summary>
        public static readonly DependencyProperty PageIndexProperty =
           DependencyProperty.Register("PageIndex",
               typeof(int), typeof(ViewResult));
        public static readonly DependencyProperty NumberOfPagesProperty =
           DependencyProperty.Register("NumberOfPages",
               typeof(int), typeof(ViewResult));
        /// <summary>
        /// A bubbling routed event named "Next": once raised, it travels from the raising element
        /// up through its ancestors to plain RoutedEventHandler handlers.
        /// </summary>
        public static readonly RoutedEvent NextPageClick = EventManager.RegisterRoutedEvent (
    "Next",RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ViewResult));

        /// <summary>
        /// Opens the audit reports view in four steps. It selects item 2 of the context list and
        /// item 0 of the report list, moves the context frame to the new-report page, then moves
        /// that page's inner frame to auditReports. Nothing happens while contextPage is null. If
        /// the main window is not a Home, the cast gives null and the access throws.
        /// </summary>
        private void OldReportsLink_MouseDown(object sender, MouseButtonEventArgs e)
        {
            Home v = Application.Current.MainWindow as Home;
            if (v.contextPage != null)
            {
                v.contextPage.contextListBox.SelectedIndex = 2;
                v.contextPage.newReport.reportList.SelectedIndex = 0;
                v.contextPage.contextFrame.NavigationService.Navigate(v.contextPage.newReport);
                v.contextPage.newReport.contextFrame.Navigate(v.contextPage.newReport.auditReports);
            }
        }
        private void ContentView_SizeChanged(object sender,SizeChangedEventArgs e)
        {
           // Resizing only shares the current width out again; see SetContentViewColumnWidth.
           SetContentViewColumnWidth();
        }
        /// <summary>
        /// Setting the sizes of Listview header
        /// </summary>
        private void SetContentViewColumnWidth()
        {
            try
            {
                // Gives each column an equal share of the list's actual width; e.g. width 800 with
                // 4 columns sets each to 200. A width of 0, as before the first layout pass,
                // leaves the widths as they are. If View is not a GridView, gView is null, and the
                // exception is caught and logged.
                GridView gView = reportListView.View as GridView;
                double w = reportListView.ActualWidth;
                if (w > 0)
                {
                    for (int i = 0; i < gView.Columns.Count; i++)
                    {
                        gView.Columns[i].Width = w / (gView.Columns.Count);
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }
        private void AnalyzeView_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SetAnalyzeViewColumnWidth();
        }
        private void SetAnalyzeViewColumnWidth()
        {
            try
            {
                // Same even split as SetContentViewColumnWidth, applied to dpb's columns and
                // width.
                GridView gView = dpb.View as GridView;
                double w = dpb.ActualWidth;
                if (w > 0)
                {
                    for (int i = 0; i < gView.Columns.Count; i++)
                    {
                        gView.Columns[i].Width = w / (gView.Columns.Count);
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SetlstSPContentViewColumnWidth", ex.Message);
            }
        }
       
        /// <summary>
        /// Ctrl+V does not raise PreviewTextInput, so the digit filter cannot see pasted text. The
        /// text before the paste is saved and the flag set, so txtPageLimit_TextChanged can check
        /// and undo the paste.
        /// </summary>
        private void txtPageLimit_PreviewKeyDown(object sender, KeyEventArgs e)  {  try {      if (Key.V == e.Key && Keyboard.Modifiers == ModifierKeys.Control)       {         pageTextBeforePaste = txtPageLimit.Text;         pastePending = true;      }   }   catch (Exception ex)   {     Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtPageLimit_PreviewKeyDown", ex.Message);  }
        }
        /// <summary>
        /// Same paste capture as txtPageLimit_PreviewKeyDown, for the current-page box.
        /// </summary>
        private void txtCurrentPage_PreviewKeyDown(object sender, KeyEventArgs e) {   
            try              {      if (Key.V == e.Key && Keyboard.Modifiers == ModifierKeys.Control)       {         pageTextBeforePaste = txtCurrentPage.Text;         pastePending = true;      }   }   catch (Exception ex)   {     Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_PreviewKeyDown", ex.Message);  }
        }
        /// <summary>
        /// Only F11 acts; every other key is ignored. The same method serves the full-screen
        /// buttons through FullScreenButton_Click.
        /// </summary>
        private void FullScreen_KeyDown(object sender, KeyEventArgs e)   {  
            try
            {
                if (e.Key == Key.F11)
                {
                    Home home = Application.Current.MainWindow as Home;
                    // An Auto-sized first column means the menu is showing, so it is collapsed to
                    // zero width and the buttons swap. Any other width counts as full screen and
                    // is set back to Auto with the menu visible.
                    if (home.contextPage.contextGrid.ColumnDefinitions[0].Width == new GridLength(30, GridUnitType.Auto))
                    {
                        home.contextPage.menuBorder.Visibility = Visibility.Collapsed;
                        home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(0);
                        btnFullScreen.Visibility = Visibility.Collapsed;
                        btnNormalView.Visibility = Visibility.Visible;
                    }
                    else
                    {
                        home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);
                        home.contextPage.menuBorder.Visibility = Visibility.Visible;
                        btnFullScreen.Visibility = Visibility.Visible;
                        btnNormalView.Visibility = Visibility.Collapsed;
                    }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_PreviewKeyDown", ex.Message);
            }
        }

        /// <summary>
        /// Handles the click event of the category buttons
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CategoryButton_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                // The target is chosen by the button's TextBlock text. Only "History" and
                // "Scheduled Reports" navigate, and any other text does nothing. If the content is
                // not a TextBlock, textBlock is null and the thrown exception is logged.
                Button button = sender as Button;
                TextBlock textBlock = button.Content as TextBlock;
                if (textBlock.Text == "History")
                {
                    Home home = Application.Current.MainWindow as Home;
                    home.contextPage.historypage.HistoryFrame.Navigate(home.contextPage.historypage._HistoryDetails);
                }
                else if (textBlock.Text == "Scheduled Reports")
                {

                    Home home = Application.Current.MainWindow as Home;
                    home.contextPage.contextFrame.Navigate(home.contextPage.jobsettings);
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CategoryButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Shows the report options of the current report again,
        /// creating them if they do not exist yet
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ModifyReport_Click(object sender, RoutedEventArgs e)
        {
            // Without viewDesign nothing happens. Otherwise the normal layout and status panel are
            // brought back first, because the options page would otherwise open with the menu
            // column still collapsed.
            if (viewDesign != null)
            {
                Home home = Application.Current.MainWindow as Home;
                home.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);
                home.contextPage.statusPanel.Visibility = Visibility.Visible;
                home.contextPage.menuBorder.Visibility = Visibility.Visible;
                btnFullScreen.Visibility = Visibility.Visible;
                btnNormalView.Visibility = Visibility.Collapsed;
                // Existing options are reused: the password-changed, publish and cwd flags are
                // cleared before the frame navigates back to them, and then Apply Schedules is
                // unchecked.
                if (viewDesign.reportOptions != null)
                {
                    ((TaskBase)viewDesign.taskSettings).ScheduleSettings.HasPasswordChanged= false;
                    viewDesign.isPublish = false;
                    viewDesign.reportOptions.cwd = false;
                    viewDesign.contentFrame.Navigate(viewDesign.reportOptions);
                    viewDesign.reportOptions.btnApplySchedules.IsChecked = false;
                    // With Apply Schedules unchecked, the Excel, mail and SharePoint choices are
                    // cleared and their group boxes disabled, so the options page opens with no
                    // scheduled output selected.
                    if (viewDesign.reportOptions.btnApplySchedules.IsChecked == false)
                    {
                        viewDesign.reportOptions.checkBoxCreateExcel.IsChecked = false;
                        viewDesign.reportOptions.chkMail.IsChecked = false;
                        viewDesign.reportOptions.checkBoxToSharePoint.IsChecked = false;
                        viewDesign.reportOptions.groupBoxFileShare.IsEnabled = false;
                        viewDesign.reportOptions.sendEmail.IsEnabled = false;
                        viewDesign.reportOptions.groupBoxSharePointSite.IsEnabled = false;
                    }
                }
                else
                {
                    viewDesign.isPublish = false;
                    // With no options yet, a new ReportOptions is built from the design's report
                    // properties, its task settings and rpType, with two flags false, and the
                    // frame navigates to it.
                    viewDesign.reportOptions = new ReportOptions(viewDesign._reportProperties, viewDesign.taskSettings, rpType, false, false);
                    viewDesign.contentFrame.Navigate(viewDesign.reportOptions);
                }
            }
        }
        /// <summary>
        /// Validates TextBox Data
        /// If the text does not match regex number then Cancel the text change
        /// 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtPageLimit_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                // The pattern matches any run of non-digits, and marking the event handled drops
                // that input; e.g. "7" gets through, while "a", "-" or "." are blocked.
                e.Handled = new Regex("[^0-9]+").IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CategoryButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// Validates TextBox Data
        /// If the text does not match regex number then Cancel the text change
        /// 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtCurrentPage_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                // Same digit-only filter as txtPageLimit_PreviewTextInput.
                e.Handled = new Regex("[^0-9]+").IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_PreviewTextInput", ex.Message);
            }
        }
        /// <summary>
        /// Checks whether the input is an integer
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        private bool IsInt(string input)
        {
            int num;
            // TryParse returns false for empty, non-numeric and out-of-range text; e.g. "12" gives
            // true, while "" and "99999999999" give false.
            if (!int.TryParse(input, out num))
            {
                return false;
            }
            return true;                        
        }
        /// <summary>
        /// Checks to ensure that the string being pasted in the TextBoc is numeric
        /// else cancels the Text Change
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtPageLimit_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Only a change marked by a paste is checked, since typed text was already
                // filtered. Text that is not an int is replaced by the saved text. Setting Text
                // here raises TextChanged again while the flag is still set, but the saved text is
                // checked there too. The flag ends cleared after one checked change.
                if (pastePending)
                {
                    if (!IsInt(txtPageLimit.Text))
                    {
                        txtPageLimit.Text = pageTextBeforePaste;
                        e.Handled = true;
                    }
                    pastePending = false;
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtPageLimit_TextChanged", ex.Message);
            }
        }
        private void txtCurrentPage_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                if (pastePending)
                {
                    // Same paste check as txtPageLimit_TextChanged, for the current-page box.
                    if (!IsInt(txtCurrentPage.Text))
                    {
                        txtCurrentPage.Text = pageTextBeforePaste;
                        e.Handled = true;
                    }
                    pastePending = false;
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_TextChanged", ex.Message);
            }
        }
        /// <summary>
        /// Hack to get the Previous text from text box.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtPageLimit_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // A right-click can open the context menu's Paste, which bypasses the Ctrl+V
                // handler, so the text is saved here too. The flag is set on any right-click, so
                // the box's next text change is checked whatever causes it.
                pageTextBeforePaste = txtPageLimit.Text;
                pastePending = true;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtPageLimit_PreviewMouseRightButtonDown", ex.Message);
            }
        }

        private void txtCurrentPage_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Same right-click capture as txtPageLimit_PreviewMouseRightButtonDown, for the
                // current-page box.
                pageTextBeforePaste = txtCurrentPage.Text;
                pastePending = true;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_PreviewMouseRightButtonDown", ex.Message);
            }
        }

        /// <summary>
        /// Adds a notification for the report that is getting ready
        /// </summary>
        private void AddNotification()
        {
            try
            {
                Home home = Application.Current.MainWindow as Home;
                // The count adds one for the report now starting; e.g. 2 running tasks show 3.
                // Notifier is updated only when not null, and then only its first entry.
                RunningTasksDetails tasksDetails = RunningTasksDetails.CreateInstance(false);
                int taskCount = tasksDetails.TasksDetailsList.Count + 1;
                if (home.Notifier != null)
                {
                    home.Notifier[0].TaskCount = taskCount;
                    home.Notifier[0].Visible = Visibility.Visible;
                }
                // The new pane starts in marquee mode at progress 0 with the "getting ready"
                // status, and is added to the main window's pane list. If objTaskSettings is not a
                // TaskBase, the cast throws and the exception is logged.
                NotificationStatusPane pane = new NotificationStatusPane();
                pane.IsMarquee = true;
                pane.ProgressValue = 0;
                pane.ReportName = currentReportName;
                pane.ReportType = rpType;
                pane.ReportStatus = "Report is getting ready...";
                pane.Category = objModelReportProperties.Category;
                pane.TaskName = ((TaskBase)objTaskSettings).SourceTaskName;
                home.NotifyPane.Add(pane);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReGenerateReport", ex.Message);
            }
        }
        
        #region HomePage

        /// <summary>
        /// Performs all UI clean up before the result is displayed
        /// </summary>
        private void ResetResultView()
        {
            // Puts the page into its "getting ready" state. The result list, rows label and
            // several panels are hidden, dpd is shown and resultJobId goes back to 0.
            try
            {
                //Hiding Controls

                reportListView.Visibility = Visibility.Collapsed;
                lblRowsPerPage.Visibility = Visibility.Collapsed;
                dpd.Visibility = Visibility.Visible;
                doh.Visibility = Visibility.Collapsed;
                dob.Visibility = Visibility.Collapsed;
                resultJobId = 0;
                pEJ2aZ.Visibility = Visibility.Collapsed;

                //---------------
                reportProgressText.Text = "Report is getting ready...";
                dpb.Visibility = Visibility.Collapsed;
                dos.Visibility = Visibility.Collapsed;
                doz.Visibility = Visibility.Collapsed;
                // Rows are trimmed only when more than two exist, and then every row except row 0
                // is removed; e.g. 5 rows leave 1. With exactly two rows, both stay.
                if (don.RowDefinitions.Count > 2)
                {
                    for (int i = don.RowDefinitions.Count - 1; i >= 0; i--)
                    {
                        if (i != 0)
                        {
                            // The loop runs from the last row back, so each RemoveAt leaves the
                            // rows still to visit in place. Every row except row 0 goes.
                            don.RowDefinitions.RemoveAt(i);
                        }
                     }
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ReGenerateReport", ex.Message);
            }
        }

        #endregion
        
        #region Show out put - Normal OR Analyzed
        
        private void HideSearchButton()
        {
            btnClearSearch.Visibility = Visibility.Collapsed;
        }
        /// <summary>
        /// removes all rows from dtResult which means data table object assiciated with current view.
        /// </summary>
        private static void ClearResultTable()
        {
            // Rows are cleared before columns, leaving an empty table with no schema for the next
            // result. Because dtResult is static, this empties the table for every instance.
            dtResult.Rows.Clear();
            dtResult.Columns.Clear();
        }
        /// <summary>
        /// Shows the current page limit in the page limit box
        /// </summary>
        private void SetPageLimitText()
        {
            // Convert.ToString turns rowsPerPage into its decimal text, e.g. 50 into "50".
            txtPageLimit.Text = Convert.ToString(rowsPerPage);
        }
      
      
        private void ShowRecordCount()
        {
            // Hides the main window's processing popup, then shows totalRows and keeps it in
            // shownRecordCount.
            Home home = Application.Current.MainWindow as Home;
            home.ProcessStatusPopup.Visibility = Visibility.Collapsed;
            lblRecordCount.Content = totalRows;
            shownRecordCount = totalRows;
        }

        /// <summary>
        /// Binds the page with a new set of Records
        /// </summary>
        private void BindResult()
        {
            // Setting the source to null first makes the assignment a real change. DefaultView is
            // the same object each time, so assigning it again on its own would not rebind the
            // list.
            reportListView.ItemsSource = null;
            reportListView.ItemsSource = dtResult.DefaultView;
            // When every row fits one page, the range ends at totalRows; e.g. 30 rows at 50 per
            // page with firstShownRow 1 gives "1 - 30". Otherwise it ends at firstShownRow +
            // rowsPerPage - 1; e.g. first row 51 at 50 per page gives "51 - 100".
            if (totalRows <= rowsPerPage)
            {
                lblRowRange.Content = Convert.ToString(firstShownRow) + " - " + Convert.ToString(totalRows);
            }
            else
            {
                lblRowRange.Content = Convert.ToString(firstShownRow) + " - " + Convert.ToString(Convert.ToInt32(firstShownRow + Convert.ToInt32(rowsPerPage) - 1));
            }
        }
        /// <summary>
        /// Shows the contextual message for a report without records
        /// </summary>
        private void ShowContextMessage()
        {
            try
            {
                // The message is chosen by ReportAnalyzer from the report name. On failure the old
                // text stays and the error is logged.
                ReportAnalyzer analyzer = new ReportAnalyzer();
                noRecordsText.Text = analyzer.GetContextualMessageForNoRecords(currentReportName);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "ListProducts", new object[] { "Context Message", ex.Message });
            }
        }
        /// <summary>
        /// Shows the current page and the number of pages
        /// </summary>
        private void UpdatePageCount()
        {
            txtCurrentPage.Text = Convert.ToString(currentPage);
            // Rounds a fractional page count up and stores it back in the static field; e.g. 2.3
            // becomes 3.
            pageCount = Math.Ceiling(pageCount);
            lblPageCount.Content = pageCount;
        }
        #endregion

        /// <summary>
        /// The full screen and normal view buttons switch the layout as F11 does.
        /// </summary>
        private void FullScreenButton_Click(object sender, RoutedEventArgs e)
        {
            // Builds F11 KeyDown arguments from the primary keyboard and this page's presentation
            // source, with timestamp 0. Both view buttons can then reuse the F11 toggle, which
            // checks the current column width.
            FullScreen_KeyDown(sender, new KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(this), 0, Key.F11) { RoutedEvent = Keyboard.KeyDownEvent });
        }

        private async void HideStatusGrid()
        {
            // Collapses the running-status grid; btnCloseStatus calls this through a lambda.
            reportRunningGrid.Visibility = Visibility.Collapsed;
        }

        private static bool IsDefaultReportType(RunningTasksDetails.RunningTasksDetailsClass task)
        {
            // Returns true only when the task's reportType is 0.
            return task.reportType == 0;
        }

        /// <summary>
        /// Attaches the handlers to the controls of the page
        /// </summary>
        private void AttachEventHandlers()
        {
            // Attaches every listed handler. Calling this again would attach each one twice, so
            // each event would then run its handler twice.
            Loaded += Page_Loaded;
            btnReportCategories.Click += CategoryButton_Click;
            btnModifyReport.Click += ModifyReport_Click;
            btnRegenerateReport.Click += regenerateButton_Click;
            btnFilter.Click += customFilter_Click;
            btnExportReport.Click += exportButton_Click;
            btnEmail.Click += emailButton_Click;
            // Full-screen and normal-view buttons share one handler, because the toggle works out
            // the current state from the column width.
            btnFullScreen.Click += FullScreenButton_Click;
            btnNormalView.Click += FullScreenButton_Click;
            reportSearchBox.FocusableChanged += TheField_FocusableChanged;
            reportSearchBox.KeyDown += TheField_KeyDown;
            reportSearchBox.SelectionChanged += TheField_SelectionChanged;
            btnClearSearch.Click += closeButton_Click;
            btnPublish.Click += publishButton_Click;
            btnResetColumnWidths.Click += btnResetColWidthInRepoRuntime_Click;
            reportListView.SelectionChanged += InventoryListView_SelectionChanged;
            btnFirstPage.Click += btnFirstPageClick;
            btnLastPage.Click += btnLastPageClick;
            btnPreviousPage.Click += btnPreviousPageClick;
            btnNextPage.Click += btNextPageClick;
            txtPageLimit.PreviewTextInput += txtPageLimit_PreviewTextInput;
            txtPageLimit.KeyDown += txtPageLimit_KeyDown;
            txtPageLimit.PreviewKeyDown += txtPageLimit_PreviewKeyDown;
            txtPageLimit.TextChanged += txtPageLimit_TextChanged;
            txtPageLimit.PreviewMouseRightButtonDown += txtPageLimit_PreviewMouseRightButtonDown;
            txtCurrentPage.PreviewTextInput += txtCurrentPage_PreviewTextInput;
            txtCurrentPage.KeyDown += txtCurrentPage_KeyDown;
            txtCurrentPage.PreviewKeyDown += txtCurrentPage_PreviewKeyDown;
            txtCurrentPage.TextChanged += txtCurrentPage_TextChanged;
            txtCurrentPage.PreviewMouseRightButtonDown += txtCurrentPage_PreviewMouseRightButtonDown;
            dpb.SizeChanged += AnalyzeView_SizeChanged;
            btnCancelReport.Click += btCancel_Click;
            btnCancelReport.KeyDown += btCancel_KeyDown;
            // The lambda drops the sender and arguments, since HideStatusGrid takes none.
            btnCloseStatus.Click += (closeSender, closeArgs) => HideStatusGrid();
            btnCloseStatus.KeyDown += RV_KeyDown;
            oldReportsLink.MouseDown += OldReportsLink_MouseDown;
        }
    }
}
