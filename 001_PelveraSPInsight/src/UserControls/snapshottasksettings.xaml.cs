/*
 * Provides a WPF page for naming a task and setting its schedule, export, publish and email
 * options. The page is backed by one of two objects: a snapshot task's TaskSettings (taskManager)
 * or a live compare's LiveCompareSettings (liveCompareSettings), and the constructor that is
 * called decides which one is non-null. LoadScheduleSettings copies the stored schedule and
 * delivery flags into the controls. The public SaveScheduleSettings copies the controls back, but
 * only while the schedule box is checked, and Validate checks the task name before the caller goes
 * on. Most handlers pick their target by testing taskManager for null, and Page_Loaded either
 * refills the form in edit mode or sets it to defaults and fills the publish URL list from the
 * live compare's two sites.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;
using CheckBox = System.Windows.Controls.CheckBox;
using Expander = System.Windows.Controls.Expander;
using Grid = System.Windows.Controls.Grid;
using MessageBox = System.Windows.MessageBox;
using RadioButton = System.Windows.Controls.RadioButton;
using TextBox = System.Windows.Controls.TextBox;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SnapShotTaskSettings.xaml
    /// </summary>
    public partial class SnapShotTaskSettings : Page
    {
        /// <summary>
        /// Settings of the snapshot task being edited; null when the page was built from a live
        /// compare, and the description, password and save code use that null to fall through to
        /// liveCompareSettings.
        /// </summary>
        private TaskSettings taskManager;
        /// <summary>
        /// When true, isValidName skips the duplicate-name check and Page_Loaded refills the form
        /// from stored settings; the back link clears it before navigating away.
        /// </summary>
        private bool editMode;
        private string browsepath = "";
        /// <summary>
        /// Holds the publish URL handed to BrowseDialogForPublish together with this page; after
        /// the dialog closes, a non-empty value here is copied into TBUrl.
        /// </summary>
        internal string publishPath = "";
        internal string EmailSuccessScanDescription = "";
        /// <summary>
        /// Assigned the live compare's schedule user name in LoadScheduleSettings; the snapshot
        /// branch leaves it untouched.
        /// </summary>
        internal string EmailSkipScanDescription = "";
        /// <summary>
        /// Tracks the task name box, not the description box: TaskNameTextBox_TextChanged copies
        /// the name here on each edit.
        /// </summary>
        internal string strDescription = "";
        /// <summary>
        /// Items for the publish URL combo; Page_Loaded appends the source site URL and then the
        /// target site URL, so index 0 is the source.
        /// </summary>
        List<string> source = new List<string>();
        internal string toAddress = "";
        /// <summary>
        /// Set only by the live-compare constructor, from liveCompare.liveSettings, and null on the
        /// snapshot path.
        /// </summary>
        internal LiveCompareSettings liveCompareSettings;
        /// <summary>
        /// Owning live-compare wizard, whose sites, navigation frame and step controls are used by
        /// Page_Loaded and the back link.
        /// </summary>
        internal LiveCompare liveCompare;
        /// <summary>
        /// Passed as Owner to the publish browse dialog.
        /// </summary>
        private Home homeWindow;
        internal BrowseDialogForPublish browseDialogForPublish;
        /// <summary>
        /// Helper created by each constructor with this page; btnCheckName_Click uses it to resolve
        /// names in the recipient box.
        /// </summary>
        internal Pages.SendMail objSendMail;

        /// <summary>
        /// Snapshot path: takes the task settings and edit flag from the TakeSnapShot, so
        /// LoadScheduleSettings runs with liveCompareSettings null and fills the form from
        /// taskManager.
        /// </summary>
        public SnapShotTaskSettings(TakeSnapShot takeSnapshot)
        {
            InitializeComponent();
            objSendMail = new Pages.SendMail(this);
            taskManager = takeSnapshot.m_TaskSettings;
            editMode = takeSnapshot.Editmode;
            // Runs before the name and description are filled in; LoadScheduleSettings does not
            // read either box or editMode, so this order leaves its result unchanged.
            LoadScheduleSettings();
            if (editMode)
            {
                // Filled only in edit mode; a new task starts with empty boxes.
                txtTaskName.Text = taskManager.TaskName;
                txtDescription.Text = taskManager.Description;
            }
        }

        /// <summary>
        /// Live-compare path: taskManager stays null, so every handler that tests it writes to
        /// liveCompareSettings instead.
        /// </summary>
        public SnapShotTaskSettings(LiveCompare liveCompare, bool isEditMode)
        {
            InitializeComponent();
            objSendMail = new Pages.SendMail(this);
            this.liveCompare = liveCompare;
            liveCompareSettings = liveCompare.liveSettings;
            // editMode is assigned after the load, which is harmless because LoadScheduleSettings
            // never reads it.
            LoadScheduleSettings();
            editMode = isEditMode;
            if (isEditMode)
            {
                txtTaskName.Text = liveCompareSettings.TaskName;
                txtDescription.Text = liveCompareSettings.Description;
            }
        }

        /// <summary>
        /// Fills the month, weekday and week-part lists, then copies the schedule of whichever
        /// settings object exists into the controls. The two branches mirror each other field for
        /// field. Any exception, such as an unparsable stored date, stops the copy and is logged,
        /// so controls after the failing step keep their earlier values.
        /// </summary>
        private void LoadScheduleSettings()
        {
            // Short format shows only the date part in both the end-date picker and the start-date
            // picker.
            dpEndDate.SelectedDateFormat = System.Windows.Controls.DatePickerFormat.Short;
            DateSelectorDatePicker.SelectedDateFormat = System.Windows.Controls.DatePickerFormat.Short;
            // The live-compare settings are re-read from storage on every call, so a reload discards
            // unsaved edits held in them; a snapshot task keeps the settings it was opened with.
            if (liveCompareSettings != null) liveCompareSettings.Read();
            // Keys and values are the same text, so the combo's items are KeyValuePair entries;
            // "Select All" comes first, so month indexes start at 1 with January.
            Dictionary<string, object> monthsList = new Dictionary<string, object>();
            monthsList.Add("Select All", "Select All");
            monthsList.Add("January", "January");
            monthsList.Add("February", "February");
            monthsList.Add("March", "March");
            monthsList.Add("April", "April");
            monthsList.Add("May", "May");
            monthsList.Add("June", "June");
            monthsList.Add("July", "July");
            monthsList.Add("August", "August");
            monthsList.Add("September", "September");
            monthsList.Add("October", "October");
            monthsList.Add("November", "November");
            monthsList.Add("December", "December");
            MonthComboxControl.ItemsSource = monthsList;
            // Order matters: save casts the selected index to ScheduleTaskWeekDays and load casts
            // that enum back to an index, so Monday must stay at index 0 to match the enum's
            // numbering.
            List<string> weekDaysList = new List<string>();
            weekDaysList.Add("Monday");
            weekDaysList.Add("Tuesday");
            weekDaysList.Add("Wednesday");
            weekDaysList.Add("Thursday");
            weekDaysList.Add("Friday");
            weekDaysList.Add("Saturday");
            weekDaysList.Add("Sunday");
            cmbWeekDaysList.ItemsSource = weekDaysList;
            // Same index-to-enum contract with ScheduleTaskWeekPart: First is 0 and Last is 4.
            List<string> weekPartList = new List<string>();
            weekPartList.Add("First");
            weekPartList.Add("Second");
            weekPartList.Add("Third");
            weekPartList.Add("Fourth");
            weekPartList.Add("Last");
            cmbWeekPartList.ItemsSource = weekPartList;
            try
            {
                if (liveCompareSettings != null)
                {
                    UserNameBox.Text = liveCompareSettings.ScheduleSettings.UserName;
                    EmailSkipScanDescription = liveCompareSettings.ScheduleSettings.UserName;
                    // Seeds the combo with the enum's numeric value; the switch below then sets
                    // the index per run type, for example DayOfTheWeekOfEveryMonth ends up on
                    // index 2, the Monthly item.
                    TaskTypeComboBox.SelectedIndex = (int)liveCompareSettings.ScheduleSettings.ScheduleRunType;
                    // Convert.ToDateTime turns a null string into DateTime.MinValue and throws on
                    // text it cannot parse, which ends the load through the catch.
                    DateSelectorDatePicker.DisplayDate = Convert.ToDateTime(liveCompareSettings.ScheduleSettings.StartDate);
                    DateSelectorDatePicker.Text = liveCompareSettings.ScheduleSettings.StartDate;
                    string startTime = liveCompareSettings.ScheduleSettings.StartTime;
                    // Start time is stored as "HH:mm" text by SaveScheduleSettings; for example
                    // "14:05" converts to today's date at 14:05 for the time picker.
                    tpTimeSelect.Value = Convert.ToDateTime(startTime);
                    ScheduleTaskRunType runType = liveCompareSettings.ScheduleSettings.ScheduleRunType;
                    switch (runType)
                    {
                        case ScheduleTaskRunType.Daily:
                            // The daily interval goes into the numeric up-down through NumValue.
                            txtDays.NumValue = liveCompareSettings.ScheduleSettings.DaysInterval;
                            TaskTypeComboBox.SelectedIndex = 0;
                            break;
                        case ScheduleTaskRunType.Weekly:
                            TaskTypeComboBox.SelectedIndex = 1;
                            // The weekly interval is shown as the content of txtWeeks.
                            txtWeeks.Content = liveCompareSettings.ScheduleSettings.WeeksInterval;
                            // SaveScheduleSettings stores upper-case day names joined by " | ",
                            // for example "SUNDAY | WEDNESDAY"; each box is ticked when its
                            // upper-cased caption occurs in that text, so the captions must be the
                            // plain day names. A null string throws and is logged.
                            string selectedWeekDays = liveCompareSettings.ScheduleSettings.SelectedWeekDays;
                            SundayCheckBox.IsChecked = selectedWeekDays.IndexOf(SundayCheckBox.Content.ToString().ToUpper()) > -1;
                            MondayCheckBox.IsChecked = selectedWeekDays.IndexOf(MondayCheckBox.Content.ToString().ToUpper()) > -1;
                            TuesdayCheckBox.IsChecked = selectedWeekDays.IndexOf(TuesdayCheckBox.Content.ToString().ToUpper()) > -1;
                            WednesdayCheckBox.IsChecked = selectedWeekDays.IndexOf(WednesdayCheckBox.Content.ToString().ToUpper()) > -1;
                            ThursdayCheckBox.IsChecked = selectedWeekDays.IndexOf(ThursdayCheckBox.Content.ToString().ToUpper()) > -1;
                            FridayCheckBox.IsChecked = selectedWeekDays.IndexOf(FridayCheckBox.Content.ToString().ToUpper()) > -1;
                            SaturdayCheckBox.IsChecked = selectedWeekDays.IndexOf(SaturdayCheckBox.Content.ToString().ToUpper()) > -1;
                            break;
                        case ScheduleTaskRunType.Monthly:
                            TaskTypeComboBox.SelectedIndex = 2;
                            string monthsList1 = liveCompareSettings.ScheduleSettings.SelectedMonths;
                            // The two monthly radio buttons are exclusive: this case selects the
                            // day-of-month option and its numeric value.
                            MonthlyDaysOptionRadioButton.IsChecked = true;
                            MonthlyOnRadioButton.IsChecked = false;
                            txtDayOfMonth.NumValue = liveCompareSettings.ScheduleSettings.DayOfMonth;
                            break;
                        case ScheduleTaskRunType.DayOfTheWeekOfEveryMonth:
                            TaskTypeComboBox.SelectedIndex = 2;
                            string monthsList2 = liveCompareSettings.ScheduleSettings.SelectedMonths;
                            // The week-part and weekday combos are restored by index from the
                            // stored enums, using the list order set up above.
                            MonthlyDaysOptionRadioButton.IsChecked = false;
                            MonthlyOnRadioButton.IsChecked = true;
                            cmbWeekPartList.SelectedIndex = (int)liveCompareSettings.ScheduleSettings.WeekPart;
                            cmbWeekDaysList.SelectedIndex = (int)liveCompareSettings.ScheduleSettings.WeekDays;
                            break;
                        // Once and startup need only the combo index; the Once date was already
                        // put into the picker above.
                        case ScheduleTaskRunType.Once:
                            TaskTypeComboBox.SelectedIndex = 3;
                            break;
                        case ScheduleTaskRunType.AtSystemStartup:
                            TaskTypeComboBox.SelectedIndex = 4;
                            break;
                    }
                    // Reads the schedule box as it stands when the load runs. In the constructors
                    // it has not yet been checked by Page_Loaded, so this block clears and
                    // disables every delivery option, and the flag blocks below can then check
                    // them again.
                    if (ScheduleChkBx.IsChecked == false)
                    {
                        ExportChkBx.IsChecked = false;
                        EmailChkBx.IsChecked = false;
                        ChkBox_ExportToWss.IsChecked = false;
                        TBPasswordSetting.IsEnabled = false;
                        ToMBSettings.IsEnabled = false;
                        StkPnlExportToWss.IsEnabled = false;
                    }
                    // Export is restored with its stored folder and file name; otherwise the file
                    // name box gets the default name pattern and the password setting is disabled.
                    if (liveCompareSettings.ScheduleInfo.isExportNeeded)
                    {
                        ExportChkBx.IsChecked = true;
                        txtfolderpath.Text = liveCompareSettings.ScheduleInfo.exportPath;
                        TextBoxExporttoFilename.Text = liveCompareSettings.ScheduleInfo.exportFileName;
                    }
                    else
                    {
                        TBPasswordSetting.IsEnabled = false;
                        ExportChkBx.IsChecked = false;
                        TextBoxExporttoFilename.Text = "<ReportName>-<Timestamp>";
                    }
                    // Same pattern for publishing: the stored URL and file name, or the default
                    // name pattern with the publish panel disabled.
                    if (liveCompareSettings.ScheduleInfo.isPublishNeeded)
                    {
                        ChkBox_ExportToWss.IsChecked = true;
                        TBUrl.Text = liveCompareSettings.ScheduleInfo.publishPath;
                        TextBoxExporttoWssFilename.Text = liveCompareSettings.ScheduleInfo.publishFileName;
                    }
                    else
                    {
                        StkPnlExportToWss.IsEnabled = false;
                        ChkBox_ExportToWss.IsChecked = false;
                        TextBoxExporttoWssFilename.Text = "<ReportName>-<Timestamp>";
                    }
                    // Email restores the recipient list and message text; when email is off, the
                    // recipient panel is disabled and the text boxes keep whatever they held.
                    if (liveCompareSettings.ScheduleInfo.isEmailNeeded)
                    {
                        EmailChkBx.IsChecked = true;
                        CommaSeperatedTextBox.Text = liveCompareSettings.ScheduleInfo.toAddress;
                        EmailDescriptionTextBox.Text = liveCompareSettings.ScheduleInfo.emailDescription;
                    }
                    else
                    {
                        ToMBSettings.IsEnabled = false;
                        EmailChkBx.IsChecked = false;
                    }
                }
                else
                {
                    // The snapshot branch mirrors the live-compare branch, except that it sets
                    // only the start picker's display month and not its text, and it does not
                    // assign EmailSkipScanDescription.
                    UserNameBox.Text = taskManager.ScheduleSettings.UserName;
                    string userName = taskManager.ScheduleSettings.UserName;
                    TaskTypeComboBox.SelectedIndex = (int)taskManager.ScheduleSettings.ScheduleRunType;
                    DateSelectorDatePicker.DisplayDate = Convert.ToDateTime(taskManager.ScheduleSettings.StartDate);
                    string startTime = taskManager.ScheduleSettings.StartTime;
                    tpTimeSelect.Value = Convert.ToDateTime(startTime);
                    ScheduleTaskRunType runType = taskManager.ScheduleSettings.ScheduleRunType;
                    switch (runType)
                    {
                        case ScheduleTaskRunType.Daily:
                            TaskTypeComboBox.SelectedIndex = 0;
                            // DaysInterval is cast to int here, while the live-compare branch
                            // assigns it directly.
                            txtDays.NumValue = (int)taskManager.ScheduleSettings.DaysInterval;
                            break;
                        case ScheduleTaskRunType.Weekly:
                            TaskTypeComboBox.SelectedIndex = 1;
                            txtWeeks.Content = taskManager.ScheduleSettings.WeeksInterval;
                            string selectedWeekDays = taskManager.ScheduleSettings.SelectedWeekDays;
                            SundayCheckBox.IsChecked = selectedWeekDays.IndexOf(SundayCheckBox.Content.ToString().ToUpper()) > -1;
                            MondayCheckBox.IsChecked = selectedWeekDays.IndexOf(MondayCheckBox.Content.ToString().ToUpper()) > -1;
                            TuesdayCheckBox.IsChecked = selectedWeekDays.IndexOf(TuesdayCheckBox.Content.ToString().ToUpper()) > -1;
                            WednesdayCheckBox.IsChecked = selectedWeekDays.IndexOf(WednesdayCheckBox.Content.ToString().ToUpper()) > -1;
                            ThursdayCheckBox.IsChecked = selectedWeekDays.IndexOf(ThursdayCheckBox.Content.ToString().ToUpper()) > -1;
                            FridayCheckBox.IsChecked = selectedWeekDays.IndexOf(FridayCheckBox.Content.ToString().ToUpper()) > -1;
                            SaturdayCheckBox.IsChecked = selectedWeekDays.IndexOf(SaturdayCheckBox.Content.ToString().ToUpper()) > -1;
                            break;
                        case ScheduleTaskRunType.Monthly:
                            TaskTypeComboBox.SelectedIndex = 2;
                            string monthsList1 = taskManager.ScheduleSettings.SelectedMonths;
                            MonthlyDaysOptionRadioButton.IsChecked = true;
                            MonthlyOnRadioButton.IsChecked = false;
                            txtDayOfMonth.NumValue = taskManager.ScheduleSettings.DayOfMonth;
                            break;
                        case ScheduleTaskRunType.DayOfTheWeekOfEveryMonth:
                            TaskTypeComboBox.SelectedIndex = 2;
                            string monthsList2 = taskManager.ScheduleSettings.SelectedMonths;
                            MonthlyDaysOptionRadioButton.IsChecked = false;
                            MonthlyOnRadioButton.IsChecked = true;
                            cmbWeekPartList.SelectedIndex = (int)taskManager.ScheduleSettings.WeekPart;
                            cmbWeekDaysList.SelectedIndex = (int)taskManager.ScheduleSettings.WeekDays;
                            break;
                        case ScheduleTaskRunType.Once:
                            TaskTypeComboBox.SelectedIndex = 3;
                            break;
                        case ScheduleTaskRunType.AtSystemStartup:
                            TaskTypeComboBox.SelectedIndex = 4;
                            break;
                    }
                    if (ScheduleChkBx.IsChecked == false)
                    {
                        ExportChkBx.IsChecked = false;
                        EmailChkBx.IsChecked = false;
                        ChkBox_ExportToWss.IsChecked = false;
                        TBPasswordSetting.IsEnabled = false;
                        ToMBSettings.IsEnabled = false;
                        StkPnlExportToWss.IsEnabled = false;
                    }
                    if (taskManager.ScheduleInfo.isExportNeeded)
                    {
                        ExportChkBx.IsChecked = true;
                        txtfolderpath.Text = taskManager.ScheduleInfo.exportPath;
                        TextBoxExporttoFilename.Text = taskManager.ScheduleInfo.exportFileName;
                    }
                    else
                    {
                        TBPasswordSetting.IsEnabled = false;
                        ExportChkBx.IsChecked = false;
                        TextBoxExporttoFilename.Text = "<ReportName>-<Timestamp>";
                    }
                    if (taskManager.ScheduleInfo.isPublishNeeded)
                    {
                        ChkBox_ExportToWss.IsChecked = true;
                        TBUrl.Text = taskManager.ScheduleInfo.publishPath;
                        TextBoxExporttoWssFilename.Text = taskManager.ScheduleInfo.publishFileName;
                    }
                    else
                    {
                        StkPnlExportToWss.IsEnabled = false;
                        ChkBox_ExportToWss.IsChecked = false;
                        TextBoxExporttoWssFilename.Text = "<ReportName>-<Timestamp>";
                    }
                    if (taskManager.ScheduleInfo.isEmailNeeded)
                    {
                        EmailChkBx.IsChecked = true;
                        CommaSeperatedTextBox.Text = taskManager.ScheduleInfo.toAddress;
                        EmailDescriptionTextBox.Text = taskManager.ScheduleInfo.emailDescription;
                    }
                    else
                    {
                        ToMBSettings.IsEnabled = false;
                        EmailChkBx.IsChecked = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, so the failing step is not recorded.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "LoadScheduleSettings", ex.Message);
            }
        }

        /// <summary>
        /// Writes the controls back into taskManager when it exists, otherwise into
        /// liveCompareSettings. Nothing happens while the schedule box is unchecked, so earlier
        /// values, including EnableSchedule, stay as they were. A non-numeric interval or a missing
        /// time throws partway through and is logged, leaving the fields assigned before it already
        /// changed.
        /// </summary>
        public void SaveScheduleSettings()
        {
            try
            {
                if ((bool)ScheduleChkBx.IsChecked)
                {
                    if (taskManager != null)
                    {
                        // The scheduled task takes its name from the task's own name, so the name
                        // must be set before this runs.
                        taskManager.ScheduleSettings.ScheduleTaskName = taskManager.TaskName;
                        // The runner path is set on ScheduleTaskSettings itself rather than on
                        // this task's settings: the application's startup folder plus the job
                        // executable name.
                        ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                        taskManager.ScheduleSettings.EnableSchedule = true;
                        // A blank user name box keeps the stored user name instead of clearing it.
                        if (!string.IsNullOrEmpty(UserNameBox.Text))
                        {
                            taskManager.ScheduleSettings.UserName = UserNameBox.Text;
                        }
                        // Matches the selected item's displayed caption, while the start date and
                        // time switch below matches its index, so captions and item order must
                        // both stay in step with these cases.
                        switch (TaskTypeComboBox.Text)
                        {
                            case "Daily":
                                taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Daily;
                                // The number is read from the first child of the up-down's content
                                // Grid; Convert.ToInt32 throws on empty or non-numeric text, and
                                // the catch then ends the save.
                                Grid txtDaysGrid = txtDays.Content as Grid;
                                TextBox textBox = txtDaysGrid.Children[0] as TextBox;
                                taskManager.ScheduleSettings.DaysInterval = Convert.ToInt32(textBox.Text);
                                break;
                            case "Weekly":
                                taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Weekly;
                                Grid txtWeeksGrid = txtDays.Content as Grid;
                                TextBox weekTextBox = txtWeeksGrid.Children[0] as TextBox;
                                taskManager.ScheduleSettings.WeeksInterval = Convert.ToInt32(weekTextBox.Text);
                                // Builds the weekday list with " | " only between entries; for
                                // example, Sunday and Friday checked gives "Sunday | Friday",
                                // stored as "SUNDAY | FRIDAY". With no day checked, an empty
                                // string is stored.
                                string selectedWeekDays = string.Empty;
                                if ((bool)SundayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + "Sunday";
                                }
                                if ((bool)MondayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Monday";
                                }
                                if ((bool)TuesdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Tuesday";
                                }
                                if ((bool)WednesdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Wednesday";
                                }
                                if ((bool)ThursdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Thursday";
                                }
                                if ((bool)FridayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Friday";
                                }
                                if ((bool)SaturdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Saturday";
                                }
                                taskManager.ScheduleSettings.SelectedWeekDays = selectedWeekDays.ToUpper();
                                break;
                            case "Monthly":
                                // The day-of-month radio selects Monthly; otherwise the week-part
                                // and weekday combo indexes are cast to their enums, and an
                                // unselected combo yields -1.
                                if ((bool)MonthlyDaysOptionRadioButton.IsChecked)
                                {
                                    taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Monthly;
                                    Grid txtDaysGrids = txtDays.Content as Grid;
                                    TextBox textBoxNums = txtDaysGrids.Children[0] as TextBox;
                                    taskManager.ScheduleSettings.DayOfMonth = Convert.ToInt32(textBoxNums.Text);
                                }
                                else
                                {
                                    taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.DayOfTheWeekOfEveryMonth;
                                    taskManager.ScheduleSettings.WeekPart = (ScheduleTaskWeekPart)cmbWeekPartList.SelectedIndex;
                                    taskManager.ScheduleSettings.WeekDays = (ScheduleTaskWeekDays)cmbWeekDaysList.SelectedIndex;
                                }
                                break;
                            case "Once":
                                taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Once;
                                // SelectedDate is a nullable DateTime, so no date gives an empty
                                // string; otherwise the date is written in the current culture's
                                // format.
                                taskManager.ScheduleSettings.StartDate = DateSelectorDatePicker.SelectedDate.ToString();
                                break;
                            case "At System startup":
                                taskManager.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.AtSystemStartup;
                                break;
                        }
                        // For Daily, Weekly and Monthly (indexes 0 to 2) the start date is reset
                        // to today and the time taken from the picker. Once (3) keeps the date
                        // picked above and sets only the time. Startup (4) sets neither.
                        switch (TaskTypeComboBox.SelectedIndex)
                        {
                            case 0:
                            case 1:
                            case 2:
                                // DateTime.Today is midnight of the current day, written in the
                                // current culture's format.
                                taskManager.ScheduleSettings.StartDate = DateTime.Today.ToString();
                                // "HH:mm" is a 24-hour clock, so 2:05 PM is stored as "14:05",
                                // which LoadScheduleSettings reads back. Value.Value throws when
                                // no time is chosen.
                                taskManager.ScheduleSettings.StartTime = tpTimeSelect.Value.Value.ToString("HH:mm");
                                break;
                            case 3:
                                taskManager.ScheduleSettings.StartTime = tpTimeSelect.Value.Value.ToString("HH:mm");
                                break;
                        }
                    }
                    else
                    {
                        // The live-compare branch repeats the snapshot steps field for field
                        // against liveCompareSettings.
                        liveCompareSettings.ScheduleSettings.ScheduleTaskName = liveCompareSettings.TaskName;
                        ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                        liveCompareSettings.ScheduleSettings.EnableSchedule = true;
                        if (!string.IsNullOrEmpty(UserNameBox.Text))
                        {
                            liveCompareSettings.ScheduleSettings.UserName = UserNameBox.Text;
                        }
                        // The same caption matching as the snapshot branch, so both switches must
                        // change together.
                        switch (TaskTypeComboBox.Text)
                        {
                            case "Daily":
                                liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Daily;
                                Grid txtDaysGrid = txtDays.Content as Grid;
                                TextBox textBox = txtDaysGrid.Children[0] as TextBox;
                                liveCompareSettings.ScheduleSettings.DaysInterval = Convert.ToInt32(textBox.Text);
                                break;
                            case "Weekly":
                                liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Weekly;
                                Grid txtWeeksGrid = txtDays.Content as Grid;
                                TextBox weekTextBox = txtWeeksGrid.Children[0] as TextBox;
                                liveCompareSettings.ScheduleSettings.WeeksInterval = Convert.ToInt32(weekTextBox.Text);
                                string selectedWeekDays = string.Empty;
                                if ((bool)SundayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + "Sunday";
                                }
                                if ((bool)MondayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Monday";
                                }
                                if ((bool)TuesdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Tuesday";
                                }
                                if ((bool)WednesdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Wednesday";
                                }
                                if ((bool)ThursdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Thursday";
                                }
                                if ((bool)FridayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Friday";
                                }
                                if ((bool)SaturdayCheckBox.IsChecked)
                                {
                                    selectedWeekDays = selectedWeekDays + (selectedWeekDays == string.Empty ? "" : " | ") + "Saturday";
                                }
                                liveCompareSettings.ScheduleSettings.SelectedWeekDays = selectedWeekDays.ToUpper();
                                break;
                            case "Monthly":
                                if ((bool)MonthlyDaysOptionRadioButton.IsChecked)
                                {
                                    liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Monthly;
                                    Grid txtDaysGrids = txtDays.Content as Grid;
                                    TextBox textBoxNums = txtDaysGrids.Children[0] as TextBox;
                                    liveCompareSettings.ScheduleSettings.DayOfMonth = Convert.ToInt32(textBoxNums.Text);
                                }
                                else
                                {
                                    liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.DayOfTheWeekOfEveryMonth;
                                    liveCompareSettings.ScheduleSettings.WeekPart = (ScheduleTaskWeekPart)cmbWeekPartList.SelectedIndex;
                                    liveCompareSettings.ScheduleSettings.WeekDays = (ScheduleTaskWeekDays)cmbWeekDaysList.SelectedIndex;
                                }
                                break;
                            case "Once":
                                liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.Once;
                                liveCompareSettings.ScheduleSettings.StartDate = DateSelectorDatePicker.SelectedDate.ToString();
                                break;
                            case "At System startup":
                                liveCompareSettings.ScheduleSettings.ScheduleRunType = ScheduleTaskRunType.AtSystemStartup;
                                break;
                        }
                        // The same index rules: today's date for repeating types, the picked date
                        // kept for Once, nothing for startup.
                        switch (TaskTypeComboBox.SelectedIndex)
                        {
                            case 0:
                            case 1:
                            case 2:
                                liveCompareSettings.ScheduleSettings.StartDate = DateTime.Today.ToString();
                                liveCompareSettings.ScheduleSettings.StartTime = tpTimeSelect.Value.Value.ToString("HH:mm");
                                break;
                            case 3:
                                liveCompareSettings.ScheduleSettings.StartTime = tpTimeSelect.Value.Value.ToString("HH:mm");
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "saveScheduleSettings", ex.Message);
            }
        }

        /// <summary>
        /// Restores the page's ThemeBrush resource from the application resources and hides any
        /// validation error as soon as the name is edited.
        /// </summary>
        private void TaskNameTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            //set resource brush as default theme brush
            Resources["ThemeBrush"] = System.Windows.Application.Current.Resources["ThemeBrush"];
            // Focus moves to the name box on every text change, including text assigned from code.
            txtTaskName.Focus();
            strDescription = txtTaskName.Text;
            //Hide error
            ErrorLabel.Visibility = Visibility.Collapsed;
            ErrorIcon.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Fails on an empty name, or, outside edit mode, on a name TaskManagerBase already knows;
        /// the reason is returned through error, which is cleared first. Editing an existing task
        /// keeps its own name without tripping the duplicate check.
        /// </summary>
        private bool isValidName(string jobName, ref string error)
        {
            error = string.Empty;
            if (string.IsNullOrEmpty(jobName))
            {
                error = "Job name is mandatory";
                return false;
            }
            if ((editMode == false) && (TaskManagerBase.IsTaskExists(jobName)))
            {
                error = "Job with same name already exists";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Validate job name in form
        /// </summary>
        public bool Validate()
        {
            // The name is trimmed first, so "   " fails as mandatory. On failure the reason is
            // shown with a "* " prefix and the box turns light yellow; on success nothing is
            // reset, because the name handler hides the error on the next edit.
            string error = string.Empty;
            if (isValidName(txtTaskName.Text.Trim(), ref error))
            {
                return true;
            }
            ErrorLabel.Text = string.Format("{0}{1}", "* ", error);
            ErrorLabel.Visibility = Visibility.Visible;
            ErrorIcon.Visibility = Visibility.Visible;
            txtTaskName.Background = Brushes.LightYellow;
            return false;
        }

        /// <summary>
        /// Create comboboxitem for Task Category
        /// </summary>
        private ComboBoxItem CreateComboboxItem(string textContent, Brush foreColor, Brush backColor)
        {
            // Builds a horizontal panel holding a 16x16 swatch, outlined in foreColor and filled
            // with backColor, followed by the caption; the category handler depends on this
            // layout, with the rectangle at child 0 and the text at child 1.
            ComboBoxItem item = new ComboBoxItem();
            StackPanel stackPanel = new StackPanel() { Margin = new Thickness(0, 0, 0, 0) };
            stackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal;
            Rectangle rectangle = new Rectangle() { Stroke = foreColor, StrokeThickness = 1.2, Width = 16, Height = 16, Fill = backColor, Margin = new Thickness(4, 2, 4, 0), VerticalAlignment = System.Windows.VerticalAlignment.Center, HorizontalAlignment = System.Windows.HorizontalAlignment.Center };
            TextBlock txtBlock = new TextBlock() { Text = textContent, VerticalAlignment = System.Windows.VerticalAlignment.Center, HorizontalAlignment = System.Windows.HorizontalAlignment.Center, Margin = new Thickness(0, 2, 0, 0) };
            stackPanel.Children.Add(rectangle);
            stackPanel.Children.Add(txtBlock);
            item.Content = stackPanel;
            return item;
        }

        /// <summary>
        /// Copies the selected item's caption into taskManager.Category. An item not built by
        /// CreateComboboxItem fails the casts, and on the live-compare path taskManager is null;
        /// both cases are caught and logged, leaving the category unchanged.
        /// </summary>
        private void CategoryCombobox_selectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                if (cmbCategory.SelectedItem != null)
                {
                    ComboBoxItem selectedComboboxItem = (ComboBoxItem)cmbCategory.SelectedItem;
                    StackPanel selectedStackpanel = (StackPanel)selectedComboboxItem.Content;
                    Rectangle rectangle = (Rectangle)selectedStackpanel.Children[0];
                    TextBlock txtControl = (TextBlock)selectedStackpanel.Children[1];
                    taskManager.Category = txtControl.Text;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "CategoryCombobox_selectionChanged", ex.Message);
            }
        }

        /// <summary>
        /// Keeps the description of whichever settings object backs the page in step with the box
        /// on every keystroke.
        /// </summary>
        private void DescriptionTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                if (taskManager != null)
                {
                    taskManager.Description = txtDescription.Text;
                }
                else
                {
                    liveCompareSettings.Description = txtDescription.Text;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "DescriptionTextBox_TextChanged", ex.Message);
            }
        }

        /// <summary>
        /// Expanding and enabling move together with the box; a three-state null IsChecked fails
        /// the bool cast and is logged.
        /// </summary>
        private void ScheduledCheckbox_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Controls.CheckBox checkBox = sender as System.Windows.Controls.CheckBox;
                if ((bool)checkBox.IsChecked)
                {
                    ScheduleExpander.IsExpanded = true;
                    ExpanderBorderGrid.IsEnabled = true;
                }
                else
                {
                    ScheduleExpander.IsExpanded = false;
                    ExpanderBorderGrid.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "ScheduledCheckbox_Click", ex.Message);
            }
        }

        /// <summary>
        /// Opens the password dialog modally for whichever settings object backs the page, owned by
        /// the main window when it is a Home; the dialog is skipped when that object has no
        /// ScheduleSettings.
        /// </summary>
        private void SetPasswordButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Home dockitSPmanagerHomeWindow = System.Windows.Application.Current.MainWindow as Home;
                if (taskManager != null)
                {
                    if (taskManager.ScheduleSettings != null)
                    {
                        SetPasswordDialog setpasswordDialog = new SetPasswordDialog(taskManager);
                        setpasswordDialog.Owner = dockitSPmanagerHomeWindow;
                        setpasswordDialog.txtPassword.Focus();
                        setpasswordDialog.Activate();
                        setpasswordDialog.ShowDialog();
                    }
                }
                else
                {
                    if (liveCompareSettings.ScheduleSettings != null)
                    {
                        SetPasswordDialog setpasswordDialog = new SetPasswordDialog(liveCompareSettings);
                        setpasswordDialog.Owner = dockitSPmanagerHomeWindow;
                        setpasswordDialog.txtPassword.Focus();
                        setpasswordDialog.Activate();
                        setpasswordDialog.ShowDialog();
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "SetPasswordButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Compares the selection by reference with the named items, showing only the options panel
        /// for that run type. Once hides every options panel but keeps the date and start time;
        /// startup hides those as well.
        /// </summary>
        private void TaskTypeComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (TaskTypeComboBox.SelectedItem == DailySettingComboBoxItem)
            {
                DaysOptionsStackPanel.Visibility = Visibility.Visible;
                stkWeeksOptions.Visibility = Visibility.Collapsed;
                monthlyOption.Visibility = Visibility.Collapsed;
                DateSelectorStackPanel.Visibility = StartTimeLabel.Visibility = Visibility.Visible;
            }
            if (TaskTypeComboBox.SelectedItem == WeeklySettingComboBoxItem)
            {
                DaysOptionsStackPanel.Visibility = Visibility.Collapsed;
                stkWeeksOptions.Visibility = Visibility.Visible;
                monthlyOption.Visibility = Visibility.Collapsed;
                DateSelectorStackPanel.Visibility = StartTimeLabel.Visibility = Visibility.Visible;
            }
            if (TaskTypeComboBox.SelectedItem == MonthlySettingComboBoxItem)
            {
                monthlyOption.Visibility = Visibility.Visible;
                stkWeeksOptions.Visibility = Visibility.Collapsed;
                DaysOptionsStackPanel.Visibility = Visibility.Collapsed;
                DateSelectorStackPanel.Visibility = StartTimeLabel.Visibility = Visibility.Visible;
            }
            if (TaskTypeComboBox.SelectedItem == OnceSettingComboBoxItem)
            {
                monthlyOption.Visibility = Visibility.Collapsed;
                stkWeeksOptions.Visibility = Visibility.Collapsed;
                DaysOptionsStackPanel.Visibility = Visibility.Collapsed;
                DateSelectorStackPanel.Visibility = StartTimeLabel.Visibility = Visibility.Visible;
            }
            if (TaskTypeComboBox.SelectedItem == atSystemStartupSettingComboBoxItem)
            {
                monthlyOption.Visibility = Visibility.Collapsed;
                stkWeeksOptions.Visibility = Visibility.Collapsed;
                DaysOptionsStackPanel.Visibility = Visibility.Collapsed;
                DateSelectorStackPanel.Visibility = StartTimeLabel.Visibility = Visibility.Collapsed;
            }
        }

        private void DateChoose_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void WeekDayChooseRadioButton_Checked(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The end-date picker is usable only while its option is checked.
        /// </summary>
        private void DateStopAfterDate_Unchecked(object sender, RoutedEventArgs e)
        {
            dpEndDate.IsEnabled = false;
        }

        private void DateStopAfterDate_Checked(object sender, RoutedEventArgs e)
        {
            dpEndDate.IsEnabled = true;
        }

        /// <summary>
        /// The five monthly occurrence controls are enabled and disabled together.
        /// </summary>
        private void TimesStopAfter_Checked(object sender, RoutedEventArgs e)
        {
            UpDownMonthlyDate.IsEnabled = StrtDateMonthCombo.IsEnabled = DaysLabel.IsEnabled = MonthlyComboControl.IsEnabled = tblOccurence.IsEnabled = true;
        }

        private void TimesStopAfter_Unchecked(object sender, RoutedEventArgs e)
        {
            UpDownMonthlyDate.IsEnabled = StrtDateMonthCombo.IsEnabled = DaysLabel.IsEnabled = MonthlyComboControl.IsEnabled = tblOccurence.IsEnabled = false;
        }

        /// <summary>
        /// Clicking the Border inside a ComboBox template flips its drop-down open or closed;
        /// clicks from any other sender are ignored.
        /// </summary>
        private void ComboBox_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is Border)
            {
                if (((Border)sender).TemplatedParent is ComboBox)
                {
                    ComboBox comboBox = (ComboBox)((Border)sender).TemplatedParent;
                    if (comboBox.IsDropDownOpen)
                    {
                        comboBox.IsDropDownOpen = false;
                    }
                    else
                    {
                        comboBox.IsDropDownOpen = true;
                    }
                }
            }
        }

        /// <summary>
        /// An empty selection, as when the dialog is closed without picking a folder, puts
        /// TaskManagerBase.ExportFolderPath in the box instead.
        /// </summary>
        private void btnBrowse_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog();
                dialog.ShowDialog();
                if (dialog.SelectedPath != "")
                {
                    txtfolderpath.Text = dialog.SelectedPath;
                }
                else
                {
                    txtfolderpath.Text = TaskManagerBase.ExportFolderPath;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "btnBrowse_Click", ex.Message);
            }
        }

        private void btnCheckName_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Passes the recipient box by reference so the helper can resolve the entered
                // names in place.
                objSendMail.GetDisplayNames(ref CommaSeperatedTextBox);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShotTaskSettings", "btnCheckName_Click", ex.Message);
            }
        }

        /// <summary>
        /// Starts the publish browser at the URL selected in the combo; with nothing selected,
        /// ToString throws and is logged before any dialog opens. A non-empty publishPath after the
        /// modal dialog closes replaces the combo text, and the dialog's BrowseOjectActive is then
        /// cleared.
        /// </summary>
        private void btnUrlBrowse_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                publishPath = TBUrl.SelectedItem.ToString();
                BrowseDialogForPublish browseDialog = new BrowseDialogForPublish(this, BrowseType.BrowseForPublish, publishPath);
                browseDialog.exportType = Core.Exporting.ExportType.LiveCompare;
                browseDialog.Owner = homeWindow;
                browseDialog.Activate();
                browseDialog.ShowDialog();
                if (publishPath != "")
                {
                    TBUrl.Text = publishPath;
                }
                browseDialog.BrowseOjectActive = false;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "btnUrlBrowse_Click", ex.Message);
            }
        }

        private void PublishingSites_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The publish panel is usable only while the publish box is checked.
        /// </summary>
        private void ChkBox_ExportToWss_Checked(object sender, RoutedEventArgs e)
        {
            StkPnlExportToWss.IsEnabled = true;
        }

        private void ChkBox_ExportToWss_Unchecked(object sender, RoutedEventArgs e)
        {
            StkPnlExportToWss.IsEnabled = false;
        }

        /// <summary>
        /// The password setting is usable only while this box is checked.
        /// </summary>
        private void TBFileName_Checked(object sender, RoutedEventArgs e)
        {
            TBPasswordSetting.IsEnabled = true;
        }

        private void TBFileName_Unchecked(object sender, RoutedEventArgs e)
        {
            TBPasswordSetting.IsEnabled = false;
        }

        /// <summary>
        /// If CreateInstance(false) returns no export settings, the mail server dialog opens
        /// modally with this page. The recipient panel is enabled only when a second call then
        /// returns settings, so cancelling that dialog leaves the box checked but the panel
        /// disabled.
        /// </summary>
        private void EmailChkBx_Checked(object sender, RoutedEventArgs e)
        {
            Pelvera.SPInsight.Core.Models.ExportSettings exportSettings = Pelvera.SPInsight.Core.Models.ExportSettings.CreateInstance(false);
            if (exportSettings == null)
            {
                Home dockitSPmanagerHomeWindow = System.Windows.Application.Current.MainWindow as Home;
                Dialogs.MailServerSettings mailserverDialog = new Dialogs.MailServerSettings(this);
                mailserverDialog.Owner = dockitSPmanagerHomeWindow;
                mailserverDialog.Activate();
                mailserverDialog.ShowDialog();
            }

            Pelvera.SPInsight.Core.Models.ExportSettings exportSettings1 = Pelvera.SPInsight.Core.Models.ExportSettings.CreateInstance(false);
            if (exportSettings1 != null)
            {
                ToMBSettings.IsEnabled = true;
            }
        }

        /// <summary>
        /// Unchecking email disables the recipient panel but keeps its text.
        /// </summary>
        private void EmailChkBx_Unchecked(object sender, RoutedEventArgs e)
        {
            ToMBSettings.IsEnabled = false;
        }
        /// <summary>
        /// In edit mode, the name and description come from liveCompareSettings, scheduling and
        /// export are switched on, and LoadScheduleSettings runs again. The schedule box is checked
        /// first so the load's unchecked-schedule block does not clear the options, and the stored
        /// flags can still uncheck export. Otherwise the form is reset to defaults and the URL list
        /// gets the source URL, then the target URL.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (editMode)
                {
                    txtTaskName.Text = liveCompareSettings.TaskName;
                    txtDescription.Text = liveCompareSettings.Description;
                    ScheduleChkBx.IsChecked = true;
                    ScheduleExpander.IsExpanded = true;
                    ExpanderBorderGrid.IsEnabled = true;
                    ExportChkBx.IsChecked = true;
                    TBPasswordSetting.IsEnabled = true;
                    LoadScheduleSettings();
                }
                else
                {
                    TextBoxExporttoFilename.Text = "<ReportName>-<Timestamp>";
                    TextBoxExporttoWssFilename.Text = "<ReportName>-<Timestamp>";
                    FolderPathRadioBtn.IsChecked = true;
                    txtfolderpath.Text = TaskManagerBase.ExportFolderPath;
                    txtDescription.Text = "";
                    txtTaskName.Text = "";
                    source.Add(liveCompare.sourceSite.SourceSite.URL);
                    source.Add(liveCompare.targetSite.SourceSite.URL);
                    TBUrl.ItemsSource = source;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "compareSettings_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// Returns to the live-compare explorer with a new page built from the same settings and
        /// sites outside edit mode, then shows the wizard's next button, step header and step bar
        /// again; on the snapshot path liveCompare is null and nothing happens.
        /// </summary>
        private void HyperlinkBack_MouseDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (liveCompare != null)
                {
                    editMode = false;
                    liveCompare.explorer = new Pages.LiveCompareExplorer(liveCompare.liveSettings, liveCompare.sourceSite, liveCompare.targetSite, editMode);
                    liveCompare.settingsNavigation.NavigationService.Navigate(liveCompare.explorer);
                    liveCompare.nextButton.Visibility = Visibility.Visible;
                    liveCompare.stepHeader.Visibility = Visibility.Visible;
                    liveCompare.stepBar.Visibility = Visibility.Visible;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SnapShortTaskSrttings", "reportsPage_MouseDown", ex.Message);
            }
        }
    }
}
