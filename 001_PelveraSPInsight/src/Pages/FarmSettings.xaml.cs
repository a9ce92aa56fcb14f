/*
 * Edits the farm settings of an existing agent and saves them to the database. On load it fills
 * the name, port and farm-type fields from the agent view model. Typed port input is limited to
 * digits, and pasted text that does not parse as an integer is undone. On OK it finds the
 * ProvisionAgent row that matches the agent's original name, port and farm type, and updates its
 * port and farm type. It also updates the port on every favourite with that agent name, commits
 * everything in one save, refreshes the welcome page's site insight and closes the host settings
 * window.
 */
#pragma warning disable 1591

namespace Pelvera.SPInsight.Pages {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Documents;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Media.Animation;
    using System.Text.RegularExpressions;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Dialogs;
    using Pelvera.SPInsight.Core.Models.DataModels;


    /// <summary>
    /// Interaction logic for FarmSettings.xaml
    /// </summary>
    public partial class FarmSettings : Page {
    
        /// <summary>
        /// Holds the values as they were before editing; they are the lookup key for the database
        /// row, and nothing here updates them after a save.
        /// </summary>
        AgentViewModel agent;
        string txtvalue = "";
        /// <summary>
        /// Set just before a possible paste and cleared by the next port TextChanged, which then
        /// checks the new text and may undo it.
        /// </summary>
        bool isRestore = false;
        /// <summary>
        /// Port text captured just before a possible paste, written back if the pasted result is
        /// not a whole number.
        /// </summary>
        string validPortNumber = "";

        /// <summary>
        /// Taken from commonSettings so that its siteInsight can be reloaded after a successful
        /// save.
        /// </summary>
        WelcomePage welcomePage;

        /// <summary>
        /// Host window closed by both OK (after a successful save) and Cancel.
        /// </summary>
        CommonSettings commonSetting;
        public FarmSettings(AgentViewModel agent,CommonSettings commonSettings) {
            InitializeComponent();
            this.agent = agent;
            this.commonSetting = commonSettings;
            this.welcomePage = commonSettings.welcomePage;
            this.Loaded += new RoutedEventHandler(FarmSettings_Loaded);
        }
         /// <summary>
         /// Maps the combo position straight to the enum by casting, so index 2 ("UAT") becomes
         /// (SPFarmType)2; this only holds while the enum's numeric values follow the list order
         /// built in LoadFarmType.
         /// </summary>
         public SPFarmType FarmType
        {
            get
            {
                return (SPFarmType)cmbFarmtype.SelectedIndex;
            }
            set
            {
                this.cmbFarmtype.SelectedIndex = (int)value;
            }
        }
        
        List<FarmTypeClass> farmTypes;
        /// <summary>
        /// Builds six entries, each pairing a label with a colour. Index 0 is a placeholder that
        /// btnOkOnClick refuses, and the other five are real farm types.
        /// </summary>
        public void LoadFarmType()
        {
            farmTypes = new List<FarmTypeClass>();

            FarmTypeClass selectFarmType = new FarmTypeClass();
            selectFarmType.FarmType = "[Select Farm Type]";
            selectFarmType.Color = "#FFFFFF";
            farmTypes.Add(selectFarmType);
            FarmTypeClass prod = new FarmTypeClass();
            prod.FarmType = "Production";
            prod.Color = "#C8FF8A";
            farmTypes.Add(prod);
            FarmTypeClass uat = new FarmTypeClass();
            uat.FarmType = "UAT";
            uat.Color = "#FFAC91";
            farmTypes.Add(uat);
            FarmTypeClass dev = new FarmTypeClass();
            dev.FarmType = "Development";
            dev.Color = "#FF8F3E";
            farmTypes.Add(dev);
            FarmTypeClass test = new FarmTypeClass();
            test.FarmType = "Test";
            test.Color = "#739BFF";
            farmTypes.Add(test);
            FarmTypeClass qa = new FarmTypeClass();
            qa.FarmType = "QA";
            qa.Color = "#3EECFF";
            farmTypes.Add(qa);
            cmbFarmtype.ItemsSource = farmTypes;       
        }

        void FarmSettings_Loaded(object sender, RoutedEventArgs e) {
            try {
                // This index is set before LoadFarmType assigns ItemsSource; the selection that
                // counts is made from the agent further down.
                this.cmbFarmtype.SelectedIndex = 1;
                lblErrorMsg.Visibility = Visibility.Hidden;
                LoadFarmType();
                if (agent != null) {
                    txtAgentName.Text = this.agent.AgentName;
                    txtPortName.Text = this.agent.Port;
                    // Matches the stored farm-type string against the display labels; if nothing
                    // matches, FirstOrDefault returns null and the combo is left with no
                    // selection.
                    FarmTypeClass name = farmTypes.Where(m => m.FarmType == agent.FarmType).FirstOrDefault();
                    this.cmbFarmtype.SelectedItem = name;
                }
                // Detaches itself so that a later Loaded event cannot overwrite fields the user
                // has already edited.
                this.Loaded -= new RoutedEventHandler(FarmSettings_Loaded);
            }
            catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "FarmSettings_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// The label acts as a placeholder: it is hidden while the box has text and shown again
        /// when the box is empty.
        /// </summary>
        private void txtAgentName_TextChanged(object sender, TextChangedEventArgs e) {
            if (txtAgentName.Text.Length > 0) {
                LblAgentName.Visibility = Visibility.Collapsed;
            }
            else
                LblAgentName.Visibility = Visibility.Visible; 
        }

        private void txtAgentName_LostFocus(object sender, RoutedEventArgs e) {
            if (txtAgentName.Text.Length > 0) {
                LblAgentName.Visibility = Visibility.Collapsed;
            }
            else
                LblAgentName.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Clicking the placeholder hides it and moves focus into the box beneath.
        /// </summary>
        private void lblAgentName_MouseDown(object sender, MouseButtonEventArgs e) {
            LblAgentName.Visibility = Visibility.Collapsed;
            txtAgentName.Focus();
        }

        private void txtPortName_TextChanged(object sender, TextChangedEventArgs e) {
            try {
                if (txtPortName.Text.Length > 0) {
                    lblPortName.Visibility = Visibility.Collapsed;
                }
                else {
                    lblPortName.Visibility = Visibility.Visible;
                }
                // Handles a paste armed by PreviewKeyDown or PreviewMouseRightButtonDown. For
                // example, "8080" plus a pasted "abc" gives "8080abc", which fails int.TryParse,
                // so the text goes back to "8080". That assignment raises this handler again,
                // where "8080" passes and the flag is cleared. The flag fires on the next text
                // change of any kind.
                if (isRestore) {
                    if (!ValidatePort(txtPortName.Text)) {
                        txtPortName.Text = this.validPortNumber;
                        e.Handled = true;
                    }
                    isRestore = false;
                }
            }
            catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "portNumberTextBox_TextChanged", ex.Message);
            }
        }

        private void txtPortName_LostFocus(object sender, RoutedEventArgs e) {
            if (txtPortName.Text.Length > 0) {
                lblPortName.Visibility = Visibility.Collapsed;
            }
            else
                lblPortName.Visibility = Visibility.Visible;
        }

        private void lblPortName_MouseDown(object sender, MouseButtonEventArgs e) {
            lblPortName.Visibility = Visibility.Collapsed;
            txtPortName.Focus();
        }

        private void cmbFarmType_MouseLeftButtonDown(object sender, RoutedEventArgs e) {
            
        }

        /// <summary>
        /// Clicking the combo's templated Border toggles its drop-down; the work is queued on the
        /// dispatcher and awaited.
        /// </summary>
        async private void ContentPresentor_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) {

            await this.Dispatcher.BeginInvoke(new Action(() => {
                try {
                    if (sender is Border) {
                        if(((Border)sender).TemplatedParent is ComboBox)
                        {
                            ComboBox combobox = (ComboBox)((Border)sender).TemplatedParent;
                            if (combobox.IsDropDownOpen) {
                                combobox.IsDropDownOpen = false;
                            }
                            else {
                                combobox.IsDropDownOpen = true;
                            }

                        }
                       
                    }
                }
                catch (Exception ex) {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "contentPresentor_MouseLeftButtonDown()", ex.Message);
                }
            }));
        }

        async private void btnOkOnClick(object sender, RoutedEventArgs e) {

            string agentName = string.Empty;
            string agentPortNumber = string.Empty;
            string farmType = string.Empty;
            lblErrorMsg.Visibility = Visibility.Hidden;
            // Index 0 is the "[Select Farm Type]" placeholder.
            if (cmbFarmtype.SelectedIndex != 0) {
                if (txtPortName.Text.Trim() != "") {
                    Cursor = Cursors.Wait;
                    try {
                        // On a failed check, IsValid has already shown the error label, so only
                        // the cursor needs restoring.
                        if (!IsValid()) {
                            await this.Dispatcher.BeginInvoke(new Action(() => {
                                this.Cursor = Cursors.Arrow;
                            }));
                            return;
                        }
                        await this.Dispatcher.BeginInvoke(new Action(() => {
                            agentName = txtAgentName.Text.Trim();
                            agentPortNumber = txtPortName.Text.Trim();
                            farmType = cmbFarmtype.Text;
                        }));
                        var dbConnectionString = new DBConnectionString();
                        var conString = dbConnectionString.GetConnectionString();
                        var context = new SharePointContext(conString);
                        // Finds the row by the agent's original name, port and farm type. If no
                        // row matches, provisionAgent is null, and the next line throws into the
                        // catch below.
                        ProvisionAgent provisionAgent = context.ProvisionAgents.Where(agent => agent.ServerName == this.agent.AgentName && agent.Port == this.agent.Port && agent.FarmType == this.agent.FarmType).AsEnumerable().FirstOrDefault();
                        // Stores the enum's name, derived from the combo index through the
                        // FarmType property.
                        provisionAgent.FarmType = this.FarmType.ToString();
                        provisionAgent.Port = this.txtPortName.Text.Trim();
                        // Favourites are matched by agent name only, so all of that agent's
                        // favourites receive the new port.
                        var favorites = context.Favourites.Where(m => m.AgentName == this.agent.AgentName);
                        foreach (var favorite in favorites) {
                            favorite.PortNo = this.txtPortName.Text.Trim();
                        }
                        // A single SaveChanges commits the agent and favourite updates together.
                        context.SaveChanges();
                        // Reloads agent details first, then the connected-agent list, then the
                        // site collections, so the welcome page reflects the new port and farm
                        // type.
                        if (welcomePage.siteInsight != null) {
                            await welcomePage.siteInsight.LoadAgentDetails();
                            this.welcomePage.siteInsight.LoadConnectedAgents(false, false);
                            await welcomePage.siteInsight.SiteCollectionLoad();
                        }
                        // Reached only if nothing above threw; on failure the window stays open
                        // with the user's input.
                        this.commonSetting.Close();
                    }
                    catch (Exception ex) {
                        // Any failure in the lookup, the save or the refresh shows this same
                        // message.
                        MessageBox.Show("Dockit SharePoint Manager Service is not installed or configured properly in the target SharePoint Server");
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "btnOk_Click()", ex.Message);
                    }
                    await this.Dispatcher.BeginInvoke(new Action(() => {
                        this.Cursor = Cursors.Arrow;
                    }));
                }
                else {
                    this.lblErrorMsg.Text = "Port Number is blank or invalid.";
                    this.lblErrorMsg.Visibility = Visibility.Visible;
                }
            }
            else {
                MessageBox.Show("Please select a valid farm type");
            }
        }

        /// <summary>
        /// Returns false and shows lblErrorMsg when either the trimmed agent name or the trimmed
        /// port is blank. Any exception also yields false.
        /// </summary>
        private bool IsValid() {
      try {
        lblErrorMsg.Visibility = Visibility.Hidden;
        if (this.txtAgentName.Text.Trim() == "") {
          lblErrorMsg.Text = "Port Number is blank or invalid.";
          lblErrorMsg.Visibility = Visibility.Visible;
          return false;
        }
        if (this.txtPortName.Text.Trim() == "") {
          lblErrorMsg.Text = "Port Number is blank or invalid.";
          lblErrorMsg.Visibility = Visibility.Visible;
          return false;
        }
        return true;
      }
      catch (Exception) {
        return false;
      }
    }

        private void btnCancelOnClick(object sender, RoutedEventArgs e) {
          try {
            commonSetting.Close();
          }
          catch (Exception ex) {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "btnLoginCancel_Click()", ex.Message);
          }
        }

        /// <summary>
        /// Accepts any text int.TryParse can read as an Int32, so "-1" and "99999" pass; an empty
        /// string fails.
        /// </summary>
        bool ValidatePort(string text) {

            int indexNo;
            if (!int.TryParse(text, out indexNo)) {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Ctrl+V pastes without raising PreviewTextInput, so the current text is kept for a
        /// possible restore.
        /// </summary>
        private void txtPortName_PreviewKeyDown(object sender, KeyEventArgs e) {
            try {
                if (Key.V == e.Key && Keyboard.Modifiers == ModifierKeys.Control) {
                    this.validPortNumber = txtPortName.Text;
                    this.isRestore = true;
                }
            }
            catch (Exception ex) {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "portNumberTextBox_PreviewKeyDown", ex.Message);
            }
        }

        /// <summary>
        /// A right click may open the context menu and paste, so the same snapshot is taken.
        /// </summary>
        private void txtPortName_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e) {
          try {
            this.validPortNumber = txtPortName.Text;
            this.isRestore = true;
          }
          catch (Exception ex) {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "portNumberTextBox_PreviewMouseRightButtonDown", ex.Message);
          }
        }

        /// <summary>
        /// Blocks any typed text containing a non-digit. Pasted text never reaches this handler,
        /// which is why the restore path in TextChanged exists.
        /// </summary>
        private void txtPortName_PreviewTextInput(object sender, TextCompositionEventArgs e) {
          try {
            e.Handled = new Regex("[^0-9]+").IsMatch(e.Text);
          }
          catch (Exception ex) {
            ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmSettings", "portNumberTextBox_PreviewTextInput", ex.Message);
          }
        }
    }
}
