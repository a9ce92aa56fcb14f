using System;
using System.Windows;
using System.Windows.Controls;
using System.ServiceModel;
using System.IO;
using System.Diagnostics;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models;
using System.Text.RegularExpressions;
using System.Windows.Shell;
using MessageBox = System.Windows.MessageBox;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.SPData;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : System.Windows.Controls.Page, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {

        /// <summary>
        /// This shows help text for the schedule settings, placed at the toggle button that was
        /// clicked. It expects the main window to be a Home. Any other window leaves the reference
        /// null, and the call below throws. The catch then logs the error under the name
        /// HelpButton_Click.
        /// </summary>
        private void AddSchedule(object sender, RoutedEventArgs e)//Add Schedules 
        {
            try
            {
                Home DockitSPMgr = System.Windows.Application.Current.MainWindow as Home;
                string Title;
                string Content;
                Title = "Schedule Settings :";
                Content = "Dockit SharePoint Manager has an offline report generation option which allows the user to schedule multiple reports to be run at same time. For this you need to provide schedule time and the password.";
                // The toggle button is passed as the control the help dialog is tied to.
                DockitSPMgr.HelpDialog(Title, Content, (Control) hsyIm);

            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "HelpButton_Click", ex.Message);
            }
        }
        /// <summary>
        /// This shows help text for delivery settings. It follows the same pattern as AddSchedule,
        /// but the log entry is written under HelpButton_Click1.
        /// </summary>
        private void DeliverySettings(object sender, RoutedEventArgs e)////ScheduleDelivery settings
        {
            try
            {
                Home DockitSPMgr = System.Windows.Application.Current.MainWindow as Home;
                string Title;
                string Content;
                Title = "Delivery Settings :";
                Content = "Select any delivery option - export reports to a file, publish to a SharePoint library and/or e-mail to users.";
                DockitSPMgr.HelpDialog(Title, Content, (Control) cza);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "HelpButton_Click1", ex.Message);
            }
        }
        /// <summary>
        /// This returns true only when the whole string parses as an Int32, using the current
        /// culture. An empty string returns false. So does a value past Int32.MaxValue, for example
        /// "2147483648". A leading sign or surrounding white space is accepted by TryParse.
        /// </summary>
        private bool IsValidnumber(string input)
        {
            int nout;

            if (!Int32.TryParse(input, out nout))
            {
                return false;
            }

            return true;
        }

        private void NdaysBox_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            try
            {
                // Any key pressed in the day box hides the status panel tied to it, so an old
                // message does not stay up while the user edits.
                cxg.Visibility = Visibility.Collapsed;
                // This saves the day box text before a Ctrl+V paste is applied, so
                // NdaysBox_TextChanged can restore it if the paste is not a valid number. Only
                // Control on its own counts. Ctrl+Shift+V does not match the equality test, so it
                // is not tracked.
                if (e.Key == System.Windows.Input.Key.V)
                {
                    if (System.Windows.Input.Keyboard.Modifiers == System.Windows.Input.ModifierKeys.Control)
                    {
                        cvw = cxd.Text;
                        cvv = true;
                    }
                }
            }
            catch (Exception ex)
            {

                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "NdaysBox_PreviewKeyDown", ex.Message);
            }
        }

        /// <summary>
        /// This collapses the overlay first so it goes away even if cancelling fails. It then asks
        /// the cancellation source to cancel any pending work. A null source means nothing was
        /// started, so there is nothing to cancel. The button is enabled again on every path after
        /// this, including when Cancel throws.
        /// </summary>
        private void WorningClick(object sender, RoutedEventArgs e)
        {
            czy.Visibility = Visibility.Collapsed;
            try
            {
                if (cvk != null)
                {
                    cvk.Cancel();
                }
            }
            catch (Exception ex)
            {
                // A failure to cancel is shown to the user instead of being logged, unlike the
                // other handlers on this page.
                MessageBox.Show(ex.Message);
            }
            // This runs after the catch, so the button comes back even when cancellation threw.
            FIP0yZ.IsEnabled = true;

        }

        /// <summary>
        /// The following PreviewKeyDown handlers each collapse the status panel next to one text
        /// box. This happens on every key, including navigation keys, so any editing clears the
        /// last message.
        /// </summary>
        private void TxtAttatchmentFatlocation_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            QmWGl.Visibility = Visibility.Collapsed;
        }

        private void PortAttgFatName_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            sBnnV.Visibility = Visibility.Collapsed;
        }

        private void txtReportsFatlocation_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            czn.Visibility = Visibility.Collapsed;
        }

        private void PortNumber_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            czj.Visibility = Visibility.Collapsed;
        }

        private void ExporttxtBoxFormat_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            czf.Visibility = Visibility.Collapsed;
        }

        private void NdaysBox_PreviewTextInput(object sender, System.Windows.Input.TextCompositionEventArgs e)
        {
            try
            {
                // This rejects any typed or composed text that holds a character other than 0 to
                // 9. For example, "a" and "1a" are blocked, and "12" passes. Setting Handled stops
                // the text from reaching the box. Pasted text does not come through this event and
                // is checked in NdaysBox_TextChanged instead.
                Regex regex = new Regex("[^0-9]+");
                e.Handled = regex.IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "NdaysBox_PreviewTextInput", ex.Message);
            }
        }

        private void NdaysBox_TextChanged(object sender, TextChangedEventArgs e)
        {

            // Only a paste with Ctrl+V arms this check. If the pasted result does not parse as an
            // Int32, the text saved before the key went down is put back. Typed keys are already
            // filtered in NdaysBox_PreviewTextInput, so a paste is the only way non-digits can get
            // in. The flag is cleared even when the text is valid, so later edits are not checked
            // against stale saved text.
            if (cvv)
            {
                // Putting back the saved text raises TextChanged again. The flag is still set at
                // that point, so the restored text is checked once more before the flag is cleared
                // below.
                if (IsValidnumber(cxd.Text) == false)
                {
                    cxd.Text = cvw;
                    e.Handled = true;
                }
                cvv = false;
            }
        }

        /// <summary>
        /// The flag makes loading the XAML happen at most once for each instance. Calling this
        /// again returns without doing anything.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (ihO4r)
            {
                return;
            }
            ihO4r = true;
            System.Uri resourceLocater = new System.Uri("/DockitSPMgr;component/pages/reportoptions.xaml", System.UriKind.Relative);

            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        internal System.Delegate _CreateDelegate(System.Type delegateType, string handler)
        {
            return System.Delegate.CreateDelegate(delegateType, this, handler);
        }

        /// <summary>
        /// The XAML loader calls this once for each named element or hooked event, and the id
        /// matches the element's position in the markup. Ids 2 and 58 are missing because they are
        /// inside templates and are wired in IStyleConnector.Connect. An unknown id sets the loaded
        /// flag instead of failing.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 1:
                    this.cwf = ((ReportOptions)(target));
                    return;
                case 3:
                    this.Z3xY7 = ((System.Windows.Controls.DockPanel)(target));
                    return;
                case 4:
                    this.cwg = ((System.Windows.Controls.Grid)(target));
                    return;
                case 5:
                    this.cwh = ((System.Windows.Controls.Label)(target));
                    return;
                case 6:
                    this.cwi = ((Pelvera.SPInsight.UserControls.AutoCompleteTextBox)(target));
                    return;
                case 7:
                    this.cwj = ((System.Windows.Controls.Button)(target));
                    // Several radio buttons share one Checked handler, so that handler has to work
                    // out which button raised the event.
                    this.cwj.Click += new System.Windows.RoutedEventHandler(this.dbe);
                    return;
                case 8:
                    this.cwk = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 9:
                    this.e22R7Z = ((System.Windows.Controls.Button)(target));
                    return;
                case 10:
                    this.cwl = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 11:
                    this.cwm = ((System.Windows.Controls.Grid)(target));
                    return;
                case 12:
                    this.cwn = ((System.Windows.Controls.WebBrowser)(target));
                    return;
                case 13:
                    this.cwo = ((System.Windows.Controls.Grid)(target));
                    return;
                case 14:
                    this.cwp = ((System.Windows.Controls.Grid)(target));
                    return;
                case 15:
                    this.cwq = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 16:
                    this.qwEJqZ = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 17:
                    this.cwr = ((System.Windows.Controls.RadioButton)(target));
                    this.cwr.Checked += new System.Windows.RoutedEventHandler(this.dbh);
                    return;
                case 18:
                    this.cws = ((System.Windows.Controls.RadioButton)(target));
                    this.cws.Checked += new System.Windows.RoutedEventHandler(this.dbh);
                    return;
                case 19:
                    this.cwt = ((System.Windows.Controls.RadioButton)(target));
                    this.cwt.Checked += new System.Windows.RoutedEventHandler(this.dbh);
                    return;
                case 20:
                    this.A8WPHZ = ((System.Windows.Controls.RadioButton)(target));
                    this.A8WPHZ.Checked += new System.Windows.RoutedEventHandler(this.dbh);
                    return;
                case 21:
                    this.cwu = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 22:
                    this.ijb3HZ = ((System.Windows.Controls.RadioButton)(target));
                    this.ijb3HZ.Checked += new System.Windows.RoutedEventHandler(this.c0SLcZ);
                    return;
                case 23:
                    this.cwv = ((System.Windows.Controls.RadioButton)(target));
                    this.cwv.Checked += new System.Windows.RoutedEventHandler(this.c0SLcZ);
                    return;
                case 24:
                    this.cww = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 25:
                    this.jdqJ8 = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 26:
                    this.kN6Ih = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 27:
                    this.P2Qmh = ((System.Windows.Controls.Grid)(target));
                    return;
                case 28:
                    this.cwx = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 29:
                    this.JxH07Z = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 30:
                    this.cwy = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 31:
                    this.cwz = ((System.Windows.Controls.ComboBox)(target));
                    this.cwz.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.dae);
                    return;
                case 32:
                    this.cxa = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 33:
                    this.cxb = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 34:
                    this.cxc = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 35:
                    this.cxd = ((System.Windows.Controls.TextBox)(target));
                    // The three day box handlers work together. PreviewKeyDown saves the text
                    // before a paste, PreviewTextInput blocks typed non-digits, and TextChanged
                    // undoes a paste that is not numeric.
                    this.cxd.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.NdaysBox_PreviewKeyDown);
                    this.cxd.TextChanged += new System.Windows.Controls.TextChangedEventHandler(this.NdaysBox_TextChanged);
                    this.cxd.PreviewTextInput += new System.Windows.Input.TextCompositionEventHandler(this.NdaysBox_PreviewTextInput);
                    return;
                case 36:
                    this.cxe = ((System.Windows.Controls.Label)(target));
                    return;
                case 37:
                    this.PQsYz = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 38:
                    this.cxf = ((System.Windows.Controls.DatePicker)(target));
                    return;
                case 39:
                    this.VhaDJZ = ((System.Windows.Controls.DatePicker)(target));
                    return;
                case 40:
                    this.cxg = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 41:
                    this.wFnXa = ((System.Windows.Controls.Button)(target));
                    return;
                case 42:
                    this.U9TV5 = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 43:
                    this.cxh = ((System.Windows.Controls.Grid)(target));
                    return;
                case 44:
                    this.tK7yUZ = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 45:
                    this.cxi = ((System.Windows.Controls.ComboBox)(target));
                    this.cxi.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.dbi);
                    return;
                case 46:
                    this.cxj = ((System.Windows.Controls.Button)(target));
                    this.cxj.Click += new System.Windows.RoutedEventHandler(this.dbj);
                    return;
                case 47:
                    this.Xc0oqZ = ((Pelvera.SPInsight.UserControls.CircularProgressBar)(target));
                    return;
                case 48:
                    this.cxk = ((System.Windows.Controls.Grid)(target));
                    return;
                case 49:
                    this.rJOfmZ = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 50:
                    this.cxl = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 51:
                    this.cxm = ((System.Windows.Controls.Grid)(target));
                    return;
                case 52:
                    this.cxn = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 53:
                    this.k50wjZ = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 54:
                    this.cxo = ((System.Windows.Controls.RadioButton)(target));
                    this.cxo.Checked += new System.Windows.RoutedEventHandler(this.n3QX4Z);
                    return;
                case 55:
                    this.cxp = ((System.Windows.Controls.RadioButton)(target));
                    this.cxp.Checked += new System.Windows.RoutedEventHandler(this.n3QX4Z);
                    return;
                case 56:
                    this.cxq = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 57:
                    this.cxr = ((System.Windows.Controls.ListBox)(target));
                    this.cxr.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.jILY4);
                    this.cxr.KeyDown += new System.Windows.Input.KeyEventHandler(this.dby);
                    return;
                case 59:
                    this.rVaDv = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 60:
                    this.cxs = ((System.Windows.Controls.Button)(target));
                    return;
                case 61:
                    this.cxt = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 62:
                    this.b5CGPZ = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 63:
                    this.cxu = ((System.Windows.Controls.ListBox)(target));
                    return;
                case 64:
                    this.cxv = ((System.Windows.Controls.Grid)(target));
                    return;
                case 65:
                    this.cxw = ((System.Windows.Controls.Expander)(target));
                    return;
                case 66:
                    this.b6iJU = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 67:
                    this.hsyIm = ((System.Windows.Controls.Primitives.ToggleButton)(target));
                    this.hsyIm.Click += new System.Windows.RoutedEventHandler(this.AddSchedule);
                    return;
                case 68:
                    this.cxx = ((System.Windows.Shapes.Path)(target));
                    return;
                case 69:
                    this.l8t9d = ((System.Windows.Controls.CheckBox)(target));
                    // Checked, Unchecked and Click are all hooked here. A click that toggles the
                    // box raises both a state event and Click.
                    this.l8t9d.Checked += new System.Windows.RoutedEventHandler(this.dbx);
                    this.l8t9d.Unchecked += new System.Windows.RoutedEventHandler(this.loYeQZ);
                    this.l8t9d.Click += new System.Windows.RoutedEventHandler(this.dag);
                    return;
                case 70:
                    this.cxy = ((System.Windows.Controls.Grid)(target));
                    return;
                case 71:
                    this.cxz = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 72:
                    this.cya = ((System.Windows.Controls.ComboBox)(target));
                    this.cya.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.dal);
                    return;
                case 73:
                    this.h5K5x = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 74:
                    this.X828x = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 75:
                    this.gz8MH = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 76:
                    this.cyb = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 77:
                    this.cyc = ((System.Windows.Controls.ComboBoxItem)(target));
                    return;
                case 78:
                    this.EnYiDZ = ((System.Windows.Controls.Button)(target));
                    this.EnYiDZ.Click += new System.Windows.RoutedEventHandler(this.daf);
                    return;
                case 79:
                    this.XlQiX = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 80:
                    this.e5JLS = ((System.Windows.Controls.Button)(target));
                    return;
                case 81:
                    this.cyd = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 82:
                    this.cye = ((System.Windows.Controls.Label)(target));
                    return;
                case 83:
                    this.cyf = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 84:
                    this.DwktD = ((System.Windows.Controls.DatePicker)(target));
                    return;
                case 85:
                    this.z0zW2Z = ((Pelvera.SPInsight.Models.DateTimePicker)(target));
                    return;
                case 86:
                    this.Fjn23Z = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 87:
                    this.Hm3mmZ = ((System.Windows.Controls.Label)(target));
                    return;
                case 88:
                    this.cyg = ((Pelvera.SPInsight.UserControls.Numericupdown)(target));
                    return;
                case 89:
                    this.cyh = ((System.Windows.Controls.Label)(target));
                    return;
                case 90:
                    this.cyi = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 91:
                    this.DhbTyZ = ((Pelvera.SPInsight.UserControls.MultiSelectComboBox)(target));
                    return;
                case 92:
                    this.cyj = ((System.Windows.Controls.RadioButton)(target));
                    return;
                case 93:
                    this.cyk = ((Pelvera.SPInsight.UserControls.Numericupdown)(target));
                    return;
                case 94:
                    this.cyl = ((System.Windows.Controls.RadioButton)(target));
                    return;
                case 95:
                    this.cym = ((System.Windows.Controls.ComboBox)(target));
                    return;
                case 96:
                    this.cG4BVZ = ((System.Windows.Controls.ComboBox)(target));
                    return;
                case 97:
                    this.cyn = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 98:
                    this.cyo = ((Pelvera.SPInsight.UserControls.Numericupdown)(target));
                    return;
                case 99:
                    this.XhPAfZ = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 100:
                    this.cyp = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 101:
                    this.cyq = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 102:
                    this.ocq7RZ = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 103:
                    this.cyr = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 104:
                    this.cys = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 105:
                    this.w3PgR = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 106:
                    this.cyt = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 107:
                    this.lOh0N = ((System.Windows.Controls.CheckBox)(target));
                    this.lOh0N.Unchecked += new System.Windows.RoutedEventHandler(this.daj);
                    this.lOh0N.Checked += new System.Windows.RoutedEventHandler(this.YWhoTZ);
                    return;
                case 108:
                    this.cyu = ((System.Windows.Controls.DatePicker)(target));
                    return;
                case 109:
                    this.cyv = ((System.Windows.Controls.CheckBox)(target));
                    this.cyv.Checked += new System.Windows.RoutedEventHandler(this.dai);
                    this.cyv.Unchecked += new System.Windows.RoutedEventHandler(this.dah);
                    return;
                case 110:
                    this.cyw = ((System.Windows.Controls.ComboBox)(target));
                    return;
                case 111:
                    this.cyx = ((System.Windows.Controls.Label)(target));
                    return;
                case 112:
                    this.cyy = ((System.Windows.Controls.ComboBox)(target));
                    return;
                case 113:
                    this.Seb0UZ = ((System.Windows.Controls.Expander)(target));
                    return;
                case 114:
                    this.cyz = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 115:
                    this.cza = ((System.Windows.Controls.Primitives.ToggleButton)(target));
                    this.cza.Click += new System.Windows.RoutedEventHandler(this.DeliverySettings);
                    return;
                case 116:
                    this.czb = ((System.Windows.Controls.Grid)(target));
                    return;
                case 117:
                    this.czc = ((System.Windows.Controls.CheckBox)(target));
                    this.czc.Checked += new System.Windows.RoutedEventHandler(this.dbo);
                    this.czc.Unchecked += new System.Windows.RoutedEventHandler(this.dbp);
                    return;
                case 118:
                    this.czd = ((System.Windows.Controls.Grid)(target));
                    return;
                case 119:
                    this.cze = ((System.Windows.Controls.TextBox)(target));
                    this.cze.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.ExporttxtBoxFormat_PreviewKeyDown);
                    return;
                case 120:
                    this.nb6UvZ = ((System.Windows.Controls.Button)(target));
                    this.nb6UvZ.Click += new System.Windows.RoutedEventHandler(this.SA497);
                    return;
                case 121:
                    this.czf = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 122:
                    this.czg = ((System.Windows.Controls.Button)(target));
                    return;
                case 123:
                    this.czh = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 124:
                    this.czi = ((System.Windows.Controls.TextBox)(target));
                    this.czi.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.PortNumber_PreviewKeyDown);
                    return;
                case 125:
                    this.czj = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 126:
                    this.IBP5SZ = ((System.Windows.Controls.Button)(target));
                    return;
                case 127:
                    this.czk = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 128:
                    this.czl = ((System.Windows.Controls.CheckBox)(target));
                    this.czl.Checked += new System.Windows.RoutedEventHandler(this.dbq);
                    this.czl.Unchecked += new System.Windows.RoutedEventHandler(this.dbr);
                    return;
                case 129:
                    this.czm = ((System.Windows.Controls.Grid)(target));
                    return;
                case 130:
                    this.cIHt2 = ((System.Windows.Controls.TextBox)(target));
                    this.cIHt2.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.txtReportsFatlocation_PreviewKeyDown);
                    return;
                case 131:
                    this.LghVhZ = ((System.Windows.Controls.Button)(target));
                    this.LghVhZ.Click += new System.Windows.RoutedEventHandler(this.dbn);
                    return;
                case 132:
                    this.czn = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 133:
                    this.czo = ((System.Windows.Controls.Button)(target));
                    return;
                case 134:
                    this.czp = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 135:
                    this.czq = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 136:
                    this.vTWeK = ((System.Windows.Controls.CheckBox)(target));
                    this.vTWeK.Checked += new System.Windows.RoutedEventHandler(this.dbu);
                    this.vTWeK.Unchecked += new System.Windows.RoutedEventHandler(this.dbv);
                    return;
                case 137:
                    this.czr = ((System.Windows.Controls.Grid)(target));
                    return;
                case 138:
                    this.czs = ((System.Windows.Controls.TextBox)(target));
                    this.czs.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.TxtAttatchmentFatlocation_PreviewKeyDown);
                    return;
                case 139:
                    this.We0CsZ = ((System.Windows.Controls.Button)(target));
                    this.We0CsZ.Click += new System.Windows.RoutedEventHandler(this.dbw);
                    return;
                case 140:
                    this.QmWGl = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 141:
                    this.czt = ((System.Windows.Controls.Button)(target));
                    return;
                case 142:
                    this.czu = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 143:
                    this.kxpPDZ = ((System.Windows.Controls.TextBox)(target));
                    this.kxpPDZ.PreviewKeyDown += new System.Windows.Input.KeyEventHandler(this.PortAttgFatName_PreviewKeyDown);
                    return;
                case 144:
                    this.sBnnV = ((System.Windows.Controls.StackPanel)(target));
                    return;
                case 145:
                    this.czv = ((System.Windows.Controls.Button)(target));
                    return;
                case 146:
                    this.czw = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 147:
                    this.czx = ((System.Windows.Controls.RadioButton)(target));
                    this.czx.Checked += new System.Windows.RoutedEventHandler(this.dbt);
                    return;
                case 148:
                    this.ZRY9a = ((System.Windows.Controls.RadioButton)(target));
                    this.ZRY9a.Checked += new System.Windows.RoutedEventHandler(this.dbt);
                    return;
                case 149:
                    this.QoybsZ = ((System.Windows.Controls.RadioButton)(target));
                    this.QoybsZ.Checked += new System.Windows.RoutedEventHandler(this.dbt);
                    return;
                case 150:
                    this.FIP0yZ = ((System.Windows.Controls.Button)(target));
                    this.FIP0yZ.Click += new System.Windows.RoutedEventHandler(this.dam);
                    return;
                case 151:
                    this.czy = ((System.Windows.Controls.Grid)(target));
                    return;
                case 152:
                    this.czz = ((Pelvera.SPInsight.UserControls.ReportOptionsMainLoading)(target));
                    return;
                default:
                    // An unknown id marks the component as loaded, so a later call to
                    // InitializeComponent will not load the markup again.
                    this.ihO4r = true;
                    break;
            }
        }

        /// <summary>
        /// This wires events on elements created from templates or styles. These elements get a new
        /// target each time the template is applied, so they cannot be stored as fields.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
        {
            switch (connectionId)
            {
                case 2:
                    ((System.Windows.Controls.Border)(target)).MouseLeftButtonDown += new System.Windows.Input.MouseButtonEventHandler(this.dak);
                    break;
                case 58:
                    ((System.Windows.Controls.CheckBox)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.dbg);
                    ((System.Windows.Controls.CheckBox)(target)).Checked += new System.Windows.RoutedEventHandler(this.dbf);
                    break;
            }
        }

        /// <summary>
        /// This does nothing once cancellation has been requested. That way a late call cannot
        /// reset the result view after the user has cancelled. The source must not be null here, or
        /// the check throws. The view is changed only when the hosted content is a ViewReport.
        /// </summary>
        private void SetAutoCompleteItems()
        {
            if (!cvk.IsCancellationRequested)
            {
                if (cvp.bkv.ccm.Content is ViewReport)
                {
                    ViewReport vs = cvp.bkv.ccm.Content as ViewReport;
                    // This resets the view's state for a new report before any panels are shown:
                    // the counter is set to zero, the two values are copied from this page, and
                    // the state is set to NewReport.
                    vs.zWkEeZ.dna = 0;
                    vs.zWkEeZ.dmx = cwb;
                    vs.zWkEeZ.dnd = cvo;
                    vs.zWkEeZ.dnb = ReportState.NewReport;
                    // Only the progress element and its "Validating" text stay visible. The other
                    // panels are collapsed, so no results from an earlier report show while the
                    // new one is checked.
                    vs.zWkEeZ.doo.Visibility = Visibility.Collapsed;
                    vs.zWkEeZ.dpd.Visibility = Visibility.Visible;
                    vs.zWkEeZ.doh.Visibility = Visibility.Collapsed; 
                    vs.zWkEeZ.dob.Visibility = Visibility.Collapsed;
                    vs.zWkEeZ.pEJ2aZ.Visibility = Visibility.Collapsed;
                    vs.zWkEeZ.dpf.Text = "Validating the report details...";
                    vs.zWkEeZ.dos.Visibility = Visibility.Collapsed; 
                    vs.zWkEeZ.dpe.Visibility = Visibility.Collapsed;
                    vs.zWkEeZ.dpb.Visibility = Visibility.Collapsed;


                }
            }
        }
        /// <summary>
        /// This skips the work when cancellation has been requested, and the source must not be
        /// null. When the hosted content is a ViewReport that holds a design page, that page's
        /// status panel is collapsed and the view goes back to the same page instance. That
        /// instance keeps whatever state it had.
        /// </summary>
        private void ResetBindingReport()
        {
            if (!cvk.IsCancellationRequested)
            {
                ViewReport itemSelected = cvp.bkv.ccm.Content as ViewReport;
                if ((itemSelected != null) && (itemSelected.dmd != null))
                {
                    // The panel is collapsed before navigating, so the returning page does not
                    // briefly show a stale status.
                    itemSelected.dmd.czy.Visibility = System.Windows.Visibility.Collapsed;
                    itemSelected.dmr.Navigate(itemSelected.dmd);
                }
            }
        }


    }
}
