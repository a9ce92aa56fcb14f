/*
 * Builds the schedule section of a page and the site connection and tree headers it uses.
 * LoadScheduleSettings fills the month, weekday and week-part lists and then copies a TaskSettings
 * schedule into the controls. SaveScheduleSettings does the reverse into the page's taskSettings
 * field: first it switches on the frequency text, then on the frequency index. Connect builds an
 * HttpRequestManager for the typed site URL, either through browser sign-in or through stored
 * network credentials. The two GetNode overloads build tree view item headers with an icon, a
 * title and hidden refresh and cancel buttons. The shared page state is taskSettings,
 * requestManager, loadedUrls and _currentScopeURL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using Microsoft.SharePoint.Client;
using System.Net;
using System.ServiceModel;
using Microsoft.Owin.Hosting;
using Owin;
using Microsoft.AspNet.SignalR;
using System.Windows.Media.TextFormatting;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Schedule;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        /// <summary>
        /// Works with a null task: the three option lists are still filled and the controls are
        /// left as they are. Any exception is only logged, so the controls set before the failure
        /// keep their new values and later ones are skipped.
        /// </summary>
        internal void LoadScheduleSettings(TaskSettings task)
        {
            try
            {
                dpNotificationDate.SelectedDateFormat = DatePickerFormat.Short;
                dpStartDate.SelectedDateFormat = DatePickerFormat.Short;
                // Read runs before any ScheduleSettings value is used below, so the controls show
                // whatever state Read leaves in the task.
                if (task != null) task.Read();
                // Keys and values are the same month names, with "Select All" first.
                // SaveScheduleSettings joins item.Key of each selected entry, so these keys become
                // the stored text: selecting January and March saves "JANUARY | MARCH".
                Dictionary<string, object> lstMonths = new Dictionary<string, object>();
                lstMonths.Add("Select All", "Select All");
                lstMonths.Add("January", "January");
                lstMonths.Add("February", "February");
                lstMonths.Add("March", "March");
                lstMonths.Add("April", "April");
                lstMonths.Add("May", "May");
                lstMonths.Add("June", "June");
                lstMonths.Add("July", "July");
                lstMonths.Add("August", "August");
                lstMonths.Add("September", "September");
                lstMonths.Add("October", "October");
                lstMonths.Add("November", "November");
                lstMonths.Add("December", "December");
                cmbMonths.ItemsSource = lstMonths;
                // cmbWeekDay.SelectedIndex is cast to and from ScheduleTaskWeekDays, so position 0
                // (Monday) pairs with enum value 0. This list order must match the enum's numeric
                // order.
                List<string> lstWeekDays = new List<string>();
                lstWeekDays.Add("Monday");
                lstWeekDays.Add("Tuesday");
                lstWeekDays.Add("Wednesday");
                lstWeekDays.Add("Thursday");
                lstWeekDays.Add("Friday");
                lstWeekDays.Add("Saturday");
                lstWeekDays.Add("Sunday");
                cmbWeekDay.ItemsSource = lstWeekDays;
                // As with the weekdays, the index of cmbWeekPart is cast to and from
                // ScheduleTaskWeekPart, so "First" is value 0 and "Last" is value 4.
                List<string> lstRunType = new List<string>();
                lstRunType.Add("First");
                lstRunType.Add("Second");
                lstRunType.Add("Third");
                lstRunType.Add("Fourth");
                lstRunType.Add("Last");
                cmbWeekPart.ItemsSource = lstRunType;
                if (task != null)
                {
                    txtScheduleUserName.Text = task.ScheduleSettings.UserName;
                    string password = task.ScheduleSettings.UserName;
                    // Convert.ToDateTime parses with the current culture, as the value was written
                    // by ToString in SaveScheduleSettings. A null string gives DateTime.MinValue,
                    // and unparseable text throws, which skips the rest of the loading.
                    this.dpStartDate.SelectedDate = Convert.ToDateTime(task.ScheduleSettings.StartDate);
                    // The cmbScheduleFrequency index follows a fixed order: 0 Daily, 1 Weekly, 2 Monthly (both
                    // variants), 3 Once, 4 At System startup. SaveScheduleSettings switches on
                    // both the text and the index of cmbScheduleFrequency, so the combo items must keep this order
                    // and wording.
                    switch (task.ScheduleSettings.ScheduleRunType)
                    {
                        case ScheduleTaskRunType.Daily:
                            // Only the Daily case fills numDaysInterval. The other interval and
                            // day controls keep their previous values.
                            numDaysInterval.NumValue = task.ScheduleSettings.DaysInterval;
                            cmbScheduleFrequency.SelectedIndex = 0;
                            break;
                        case ScheduleTaskRunType.Weekly:
                            cmbScheduleFrequency.SelectedIndex = 1;
                            numWeeksInterval.NumValue = task.ScheduleSettings.WeeksInterval;
                            // Weekdays are matched by case-insensitive substring, so any separator
                            // in the stored text works. Boxes are only ever set to true and never
                            // cleared, so a box left checked from before stays checked. A null
                            // string throws and ends in the catch.
                            string weekin = task.ScheduleSettings.SelectedWeekDays;
                            if (weekin.ToUpper().Contains("SUNDAY"))
                            {
                                chkSunday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("MONDAY"))
                            {
                                chkMonday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("TUESDAY"))
                            {
                                chkTuesday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("WEDNESDAY"))
                            {
                                chkWednesday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("THURSDAY"))
                            {
                                chkThursday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("FRIDAY"))
                            {
                                chkFriday.IsChecked = true;
                            }
                            if (weekin.ToUpper().Contains("SATURDAY"))
                            {
                                chkSaturday.IsChecked = true;
                            }
                            break;
                        case ScheduleTaskRunType.Monthly:
                            cmbScheduleFrequency.SelectedIndex = 2;
                            string result = task.ScheduleSettings.SelectedMonths;
                            // Turns the saved form into the combo's text form: "JANUARY | MARCH"
                            // becomes "january,march", and cmbMonths.Text is set to that.
                            result = result.Replace(" | ", ",").ToLower();
                            cmbMonths.Text = result.ToLower();
                            // rdoDayOfMonth and rdoWeekdayOfMonth choose between the day-of-month form and the
                            // week-part/weekday form of a monthly schedule. Exactly one is set for
                            // each monthly run type.
                            rdoDayOfMonth.IsChecked = true;
                            rdoWeekdayOfMonth.IsChecked = false;
                            // Only the day-of-month form fills numDayOfMonth. The week-part and
                            // weekday combos keep whatever they showed.
                            numDayOfMonth.NumValue = task.ScheduleSettings.DayOfMonth;
                            break;
                        case ScheduleTaskRunType.MonthlyDOW:
                            cmbScheduleFrequency.SelectedIndex = 2;
                            string mdow = task.ScheduleSettings.SelectedMonths;
                            mdow = mdow.Replace(" | ", ",").ToLower();
                            cmbMonths.Text = mdow.ToLower();
                            rdoDayOfMonth.IsChecked = false;
                            rdoWeekdayOfMonth.IsChecked = true;
                            // The enum values are cast straight to list positions, so WeekPart 4
                            // selects "Last" and WeekDays 0 selects "Monday".
                            cmbWeekPart.SelectedIndex =(int) task.ScheduleSettings.WeekPart;
                            cmbWeekDay.SelectedIndex = (int)task.ScheduleSettings.WeekDays;
                            break;
                        // Once and At System startup set only the frequency index. The start date
                        // and time are loaded after the switch for every run type.
                        case ScheduleTaskRunType.Once:
                            cmbScheduleFrequency.SelectedIndex = 3;
                            break;
                        case ScheduleTaskRunType.OnSystemStart:
                            cmbScheduleFrequency.SelectedIndex = 4;
                           break;
                    }
                    // Moves the calendar's shown month to the start date as well as selecting that
                    // date.
                    this.dpStartDate.DisplayDate = Convert.ToDateTime(task.ScheduleSettings.StartDate);
                    string starttime = task.ScheduleSettings.StartTime;
                    // StartTime is stored as "HH:mm". Convert.ToDateTime reads "14:30" as today's
                    // date at 14:30.
                    this.startTimePicker.Value = Convert.ToDateTime(starttime);
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the caller gets no signal that loading
                // stopped part way.
                Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "LoadScheduleSettings()", ex.Message);
            }
        }

        /// <summary>
        /// Copies the page controls into the schedule settings of taskSettings. It returns false only when
        /// the password is empty, and in that case errorMessage is set. If an exception occurs,
        /// errorMessage gets its message and the flag is returned as it stood, so callers should
        /// check errorMessage as well as the result.
        /// </summary>
        public bool SaveScheduleSettings(ref string errorMessage)
        {
            // Starts as true, so when the guarded block is skipped or nothing fails, the method
            // reports success.
            bool blal = true;
            try
            {
                // Nothing is written unless btnApplySchedules is checked and taskSettings exists; in that case the
                // method returns true unchanged.
                if (btnApplySchedules.IsChecked.Value && taskSettings != null)
                {
                    // The check reads the password already held in taskSettings, not a control on
                    // the page. When it is empty, the method still goes on to write every other
                    // setting.
                    if (taskSettings.ScheduleSettings.Password == ""  || taskSettings.ScheduleSettings.Password == null)
                    {
                        blal = false;
                        errorMessage = "Password cannot be empty";
                    }
                    else
                    {
                        blal = true;
                    }
                    // The schedule's task name always follows the task's own name, so renaming the
                    // task renames its schedule entry on the next save.
                    taskSettings.ScheduleSettings.ScheduleTaskName = taskSettings.TaskName;
                    // Static property: the runner path is set once for every ScheduleTaskSettings
                    // instance. It points to an executable in the folder the application started
                    // from.
                    Windows.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                    taskSettings.ScheduleSettings.EnableSchedule = true;
                    // An empty user name box leaves the stored user name as it was, so the name
                    // can't be cleared from here.
                    if (txtScheduleUserName.Text != null && txtScheduleUserName.Text != "")
                    {
                        taskSettings.ScheduleSettings.UserName = txtScheduleUserName.Text;
                    }
                    // The cases compare against the display text of cmbScheduleFrequency. Renaming an item in the
                    // combo without changing it here would skip setting the run type.
                    switch (cmbScheduleFrequency.Text)
                    {
                        case "Daily":
                            {
                                taskSettings.ScheduleSettings.ScheduleRunType =
                                ScheduleTaskRunType.Daily;

                                // If numDaysInterval's content is not a Grid, or its first child
                                // is not a TextBox, the null reference throws. The exception ends
                                // in the catch with its message in errorMessage.
                                Grid grd = numDaysInterval.Content as Grid;
                                TextBox txtBox = grd.Children[0] as TextBox;

                                // Reads the inner TextBox of numDaysInterval. Convert.ToInt32 throws on
                                // non-numeric text, and that exception ends in the catch below.
                                taskSettings.ScheduleSettings.DaysInterval
                                    = Convert.ToInt32(txtBox.Text);
                            }
                            break;
                        case "Weekly":
                            {
                                taskSettings.ScheduleSettings.ScheduleRunType =
                                ScheduleTaskRunType.Weekly;
                                Grid grd = numDaysInterval.Content as Grid;
                                TextBox txtBox = grd.Children[0] as TextBox;

                                // The weekly interval comes from NumValue, not from the inner
                                // TextBox as in the daily case.
                                taskSettings.ScheduleSettings.WeeksInterval =
                                    Convert.ToInt32(numWeeksInterval.NumValue);

                                // Names are joined with " | " in Sunday-to-Saturday order and then
                                // upper-cased: Monday and Friday checked give "MONDAY | FRIDAY".
                                // LoadScheduleSettings reads this back with Contains.
                                string selectedWeekDays = string.Empty;
                                // The cast of a nullable IsChecked throws
                                // InvalidOperationException if a checkbox is in its indeterminate
                                // state.
                                if ((bool)chkSunday.IsChecked)
                                {
                                    selectedWeekDays += string.Empty == selectedWeekDays ? "Sunday" : "";
                                }
                                if ((bool)chkMonday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Monday";
                                }
                                if ((bool)chkTuesday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Tuesday";
                                }
                                if ((bool)chkWednesday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Wednesday";
                                }
                                if ((bool)chkThursday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Thursday";
                                }
                                if ((bool)chkFriday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Friday";
                                }
                                if ((bool)chkSaturday.IsChecked)
                                {
                                    selectedWeekDays += (string.Empty == selectedWeekDays ? "" : " | ") + "Saturday";
                                }
                                taskSettings.ScheduleSettings.SelectedWeekDays = selectedWeekDays.ToUpper();
                            }
                            break;
                        case "Monthly":
                            {
                                // Which radio button is checked decides the run type:
                                // rdoDayOfMonth gives Monthly, and anything else gives MonthlyDOW.
                                if ((bool)rdoDayOfMonth.IsChecked)
                                {
                                    taskSettings.ScheduleSettings.ScheduleRunType =
                                    ScheduleTaskRunType.Monthly;

                                    Grid grd = numDaysInterval.Content as Grid;
                                    TextBox txtBox = grd.Children[0] as TextBox;

                                    taskSettings.ScheduleSettings.DayOfMonth =
                                        Convert.ToInt32(numDayOfMonth.NumValue);

                                    // Joins the selected keys, comparing count with outOf so that
                                    // only the last key has no trailing separator. Three picks
                                    // give "January | March | May", stored as "JANUARY | MARCH |
                                    // MAY". A selected "Select All" entry is joined in like any
                                    // month.
                                    string selectedMonths = "";
                                    int count = 0;
                                    int outOf = cmbMonths.SelectedItems.Count;
                                    foreach (KeyValuePair<string, object> item in cmbMonths.SelectedItems)
                                    {
                                        count++;
                                        if (outOf == count)
                                        {
                                            selectedMonths += item.Key;
                                        }
                                        else
                                        {
                                            selectedMonths += item.Key + " | ";
                                        }

                                    }
                                    selectedMonths = selectedMonths.ToUpper();
                                    taskSettings.ScheduleSettings.SelectedMonths = selectedMonths;
                                }
                                else
                                {
                                    string selectedMonths = "";
                                    // Only this branch checks SelectedItems for null. With no
                                    // collection, SelectedMonths is saved as an empty string.
                                    if (cmbMonths.SelectedItems != null)
                                    {
                                        int count = 0;
                                        int outOf = cmbMonths.SelectedItems.Count;
                                        foreach (KeyValuePair<string, object> item in cmbMonths.SelectedItems)
                                        {
                                            count++;
                                            if (outOf == count)
                                            {
                                                selectedMonths += item.Key;
                                            }
                                            else
                                            {
                                                selectedMonths += item.Key + " | ";
                                            }
                                        }
                                        selectedMonths = selectedMonths.ToUpper();
                                    }
                                    taskSettings.ScheduleSettings.SelectedMonths = selectedMonths;
                                    taskSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.MonthlyDOW;
                                    // Both combos are stored by position, matching how
                                    // LoadScheduleSettings casts the enums back to SelectedIndex.
                                    taskSettings.ScheduleSettings.WeekPart = (ScheduleTaskWeekPart)cmbWeekPart.SelectedIndex;


                                    taskSettings.ScheduleSettings.WeekDays = (ScheduleTaskWeekDays)(cmbWeekDay.SelectedIndex);
                                }
                            }
                            break;
                        case "Once":
                            taskSettings.ScheduleSettings.ScheduleRunType =
                                ScheduleTaskRunType.Once;
                            // SelectedDate.Value throws InvalidOperationException when no date is
                            // picked. ToString uses the current culture, which
                            // LoadScheduleSettings parses back with Convert.ToDateTime.
                            taskSettings.ScheduleSettings.StartDate =
                                this.dpStartDate.SelectedDate.Value.ToString();
                            break;
                        // The text must match this item exactly, including case and spacing. This
                        // case sets only the run type, and the index switch below stores no date
                        // or time for it.
                        case "At System startup":
                            taskSettings.ScheduleSettings.ScheduleRunType =
                                ScheduleTaskRunType.OnSystemStart;
                            break;
                    }
                    // This switch runs after the text switch and relies on the item order noted in
                    // LoadScheduleSettings. Indexes 0 to 2 store the date and a 24-hour time, so
                    // 2:30 PM becomes "14:30", mirrored into ScheduleInfo. Index 3 stores only the
                    // time, as its date was set above. Index 4 stores neither.
                    switch (cmbScheduleFrequency.SelectedIndex)
                    {
                        case 0:
                        case 1:
                        case 2:
                            taskSettings.ScheduleSettings.StartDate =
                                this.dpStartDate.SelectedDate.Value.ToString();


                            taskSettings.ScheduleSettings.StartTime =
                                this.startTimePicker.Value.Value.ToString("HH:mm");


                            taskSettings.ScheduleInfo.ScheduleStartTime = this.startTimePicker.Value.Value.ToString("HH:mm");
                            break;
                        case 3:
                            taskSettings.ScheduleSettings.StartTime =
                            this.startTimePicker.Value.Value.ToString("HH:mm");
                            break;


                    }
                }
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                return blal;
            }
            return blal;
        }

        /// <summary>
        /// The text box URL becomes the scope and the source site URL before the request manager is
        /// built. loadedUrls is cleared first, so the earlier list is gone even if connecting then
        /// fails.
        /// </summary>
        private void Connect()
        {
            try
            {
                NetworkCredential credentials = null;
                loadedUrls.Clear();
                string rootsite = txtBrowseCurrentSiteCollectionURL.Text.Trim();
                // _currentScopeURL is set even when the trimmed text is empty, before the empty
                // check.
                _currentScopeURL = rootsite;

                if (!string.IsNullOrEmpty(rootsite))
                {
                    taskSettings.SourceSite.URL = _currentScopeURL;
                    // In Credentials mode the manager is created with null credentials and ADFS,
                    // and sign-in happens through signInBrowser navigating to the site so that its cookies
                    // can be obtained.
                    if (taskSettings.SourceSite.AuthenticationMode == SharePoint.Remoting.RequestManagement.SPAuthenticationMode.Credentials)
                    {                      
                        // The manager is built before navigation starts. GetOAuthCookies only
                        // starts browser navigation, and ConnectSourceSite is not called on this
                        // path.
                        requestManager = new SharePoint.Remoting.RequestManagement.HttpRequestManager(credentials, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.AuthenticationMode, SharePoint.Remoting.RequestManagement.StsProvider.ADFS, null);                      
                        GetOAuthCookies(_currentScopeURL);  
                    }
                    else
                    {                      
                        // Credentials are looked up by the source site's domain user name. They
                        // are then re-read from requestManager.Credentials, so ConnectSourceSite
                        // gets whatever the manager holds after construction.
                        credentials = (NetworkCredential)(Core.ProfileManagerBase.GetNetworkCredential(taskSettings.SourceSite.DomainUserName));                       
                        requestManager = new SharePoint.Remoting.RequestManagement.HttpRequestManager(credentials, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.AuthenticationMode);                       
                        credentials = (NetworkCredential)requestManager.Credentials;                       
                        ConnectSourceSite(credentials);
                    }
                }
                else
                {
                    MessageBox.Show("Specify a valid site url");
                }
            }

            catch (Exception ex)
            {
                // Shows the inner exception's message when there is one, since it is usually more
                // specific than the wrapper's.
                MessageBox.Show((ex.InnerException ?? ex).Message);
            }
            finally
            {
                // Runs after success, failure or an empty URL alike, so even an empty or
                // unreachable address is passed to SaveFavouriteUrl.
                SaveFavouriteUrl(txtBrowseCurrentSiteCollectionURL.Text.Trim());
            }
        }

        /// <summary>
        /// new Uri throws UriFormatException for a relative or malformed address. Connect's catch
        /// shows that message to the user.
        /// </summary>
        private void GetOAuthCookies(string siteUrl)
        {
            Uri webUrl = new Uri(siteUrl);
            signInBrowser.Navigate(webUrl);
        }

        /// <summary>
        /// The header is a horizontal StackPanel with five children in this order: icon, title, an
        /// empty description block, a refresh button and a cancel button. Header is assigned only
        /// at the end, so an exception returns an item with no header.
        /// </summary>
        public TreeViewItem GetNode(NodeDetails listInfo, bool nodeToCreate = false)
        {

            TreeViewItem item = new TreeViewItem();
            try
            {
                StackPanel sp = new StackPanel();
                sp.Orientation = System.Windows.Controls.Orientation.Horizontal;
                Image img = new Image();
                img.Margin = new Thickness(2);

                int type = 0;
                // TryParse leaves type at 0 when the text is not a number, so such nodes get the
                // icon for type 0.
                int.TryParse(listInfo.Type, out type);
                img.Source = GetImageNode(type);

                TextBlock lbl = new TextBlock();
                lbl.Margin = new Thickness(2);
                lbl.Padding = new Thickness(2);
                lbl.TextAlignment = TextAlignment.Center;
                lbl.Text = listInfo.Title;
                // nodeToCreate only changes the title to black weight at size 12; layout and
                // buttons stay the same.
                if (nodeToCreate)
                {
                    lbl.FontWeight = FontWeights.Black;
                    lbl.FontSize = 12;
                }

                TextBlock lblDesc = new TextBlock();
                lblDesc.Margin = new Thickness(2);
                lblDesc.Padding = new Thickness(2);
                lblDesc.TextAlignment = TextAlignment.Center;
                lblDesc.FontSize = 9;
                lblDesc.VerticalAlignment = VerticalAlignment.Center;
                lblDesc.HorizontalAlignment = HorizontalAlignment.Center;

                Button btn = new Button();
                // The style is looked up in this page's own resources only. A missing key leaves
                // the button with a null style.
                btn.Style = this.Resources["BackGroundLessMetroWindowButtonStyle"] as Style;
                btn.ToolTip = "Refresh";
                btn.Height = 16;
                btn.Width = 16;
                btn.Cursor = System.Windows.Input.Cursors.Hand;
                // Both buttons start collapsed and take no space until their Visibility is
                // changed.
                btn.Visibility = Visibility.Collapsed;
                btn.VerticalAlignment = VerticalAlignment.Center;
                btn.HorizontalAlignment = HorizontalAlignment.Center;
                Image imgref = new Image();
                imgref.Source = new BitmapImage(new Uri("pack://application:,,,/Dockit SharePoint Manager;component/Images/refresh.png"));
                btn.Content = imgref;
                // Refresh goes to OnExpand and cancel goes to OnCancelClick. The sender is the
                // button, whose parent is the header panel built here.
                btn.Click += OnExpand;

                Button btnRemove = new Button();
                btnRemove.Style = this.Resources["BackGroundLessMetroWindowButtonStyle"] as Style;
                btnRemove.ToolTip = "Cancel";
                btnRemove.Height = 16;
                btnRemove.Width = 16;
                btnRemove.Cursor = System.Windows.Input.Cursors.Hand;
                btnRemove.Visibility = Visibility.Collapsed;
                btnRemove.Click += OnCancelClick;
                btnRemove.VerticalAlignment = VerticalAlignment.Center;
                btnRemove.HorizontalAlignment = HorizontalAlignment.Center;
                btnRemove.Padding = new Thickness(0, 2, 0, 0);

                System.Windows.Shapes.Path pathtemp = new Path();
                // The cancel button's content is this parsed path geometry, scaled uniformly into
                // an 8 by 8 box and filled dark red.
                pathtemp.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z");
                pathtemp.Stretch = Stretch.Uniform;
                pathtemp.Fill = Brushes.DarkRed;
                pathtemp.Width = 8;
                pathtemp.Height = 8;
                pathtemp.VerticalAlignment = VerticalAlignment.Center;
                pathtemp.HorizontalAlignment = HorizontalAlignment.Center;
                pathtemp.Margin = new Thickness(2);
                btnRemove.Content = pathtemp;

                sp.Children.Add(img);
                sp.Children.Add(lbl);
                sp.Children.Add(lblDesc);
                sp.Children.Add(btn);
                sp.Children.Add(btnRemove);

                // The tooltip shows the node's URL, and Uid keeps the unparsed type string on the
                // header panel.
                sp.ToolTip = listInfo.URL;
                sp.Uid = listInfo.Type;

                item.Header = sp;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "GetNode");
            }
            return item;
        }

        /// <summary>
        /// Builds the same kind of header as the public overload, but with four children: icon,
        /// title, refresh button and cancel button. There is no description block and no bold
        /// option, so code that reads sp.Children by position sees different indexes for nodes from
        /// each overload.
        /// </summary>
        private TreeViewItem GetNode(string text, string description, string type, SharePoint.Remoting.SPWeb spWeb)
        {
            TreeViewItem item = new TreeViewItem();

            try
            {
                StackPanel sp = new StackPanel();
                sp.Orientation = System.Windows.Controls.Orientation.Horizontal;
                Image img = new Image();
                img.Margin = new Thickness(2);

                int itype = 0;
                // As in the other overload, non-numeric type text falls back to 0 for the icon.
                int.TryParse(type, out itype);

                img.Source = GetImageNode(itype);

                TextBlock lbl = new TextBlock();
                lbl.Margin = new Thickness(2);
                lbl.Padding = new Thickness(2);
                lbl.TextAlignment = TextAlignment.Center;
                lbl.Text = text;

                Button btn = new Button();
                btn.ToolTip = "Refresh";

                btn.Style = this.Resources["BackGroundLessMetroWindowButtonStyle"] as Style;
                btn.Height = 16;
                btn.Width = 16;
                btn.Cursor = System.Windows.Input.Cursors.Hand;
                // Unlike the public overload, both buttons here also get an explicit transparent
                // background on top of the shared style.
                btn.Background = Brushes.Transparent;
                btn.Visibility = Visibility.Collapsed;
                btn.VerticalAlignment = VerticalAlignment.Center;
                btn.HorizontalAlignment = HorizontalAlignment.Center;
                Image imgref = new Image();
                imgref.Source = new BitmapImage(new Uri("pack://application:,,,/DockitSPMgr;component/Images/refresh.png"));
                btn.Content = imgref;
                btn.Click += OnExpand;

                Button btnR = new Button();
                btnR.ToolTip = "Cancel";
                btnR.Style = this.Resources["BackGroundLessMetroWindowButtonStyle"] as Style;
                btnR.Height = 16;
                btnR.Width = 16;
                btnR.Cursor = System.Windows.Input.Cursors.Hand;
                btnR.Background = Brushes.Transparent;
                btnR.Visibility = Visibility.Collapsed;
                btnR.Click += OnCancelClick;
                btnR.VerticalAlignment = VerticalAlignment.Center;
                btnR.HorizontalAlignment = HorizontalAlignment.Center;
                btnR.Padding = new Thickness(0, 2, 0, 0);

                System.Windows.Shapes.Path pathtemp = new Path();
                pathtemp.Data = Geometry.Parse("F1M54.0573,47.8776L38.1771,31.9974 54.0547,16.1198C55.7604,14.4141 55.7604,11.6511 54.0573,9.94531 52.3516,8.23962 49.5859,8.23962 47.8802,9.94531L32.0026,25.8229 16.1224,9.94531C14.4167,8.23962 11.6511,8.23962 9.94794,9.94531 8.24219,11.6511 8.24219,14.4141 9.94794,16.1198L25.8255,32 9.94794,47.8776C8.24219,49.5834 8.24219,52.3477 9.94794,54.0534 11.6511,55.7572 14.4167,55.7585 16.1224,54.0534L32.0026,38.1745 47.8802,54.0534C49.5859,55.7585 52.3516,55.7572 54.0573,54.0534 55.7604,52.3477 55.763,49.5834 54.0573,47.8776z");
                pathtemp.Stretch = Stretch.Uniform;
                pathtemp.Fill = Brushes.DarkRed;
                pathtemp.Width = 8;
                pathtemp.Height = 8;
                pathtemp.VerticalAlignment = VerticalAlignment.Center;
                pathtemp.HorizontalAlignment = HorizontalAlignment.Center;
                pathtemp.Margin = new Thickness(2);
                btnR.Content = pathtemp;

                sp.Children.Add(img);
                sp.Children.Add(lbl);
                sp.Children.Add(btn);
                sp.Children.Add(btnR);

                // The tooltip here holds the description text, not a URL as in the public
                // overload. Uid again keeps the raw type string.
                sp.ToolTip = description;
                sp.Uid = type;

                item.Header = sp;

            }
            catch (Exception ex)
            {
                // Failures only show a message box, and the returned item then has no header.
                MessageBox.Show(ex.Message, "GetNode");
            }
            return item;
        }
    }
}
