/*
 * Edits the source SQL Server connection settings and saves them to ConfigurationSettings. Load
 * copies the stored SourceSQL values into the form, and SaveSQLSettings does the save on a
 * thread-pool task. The save validates the form, adds a row to the dialog's grid and renames the
 * previously configured database if its name changed. It then tests a connection with the chosen
 * authentication, saves the settings and profile, and shrinks the log when it is due. Last,
 * LoadFavouriteStackPanel closes the dialog and refreshes the main window's SQL details and
 * agents. Background code reads and writes controls through Dispatcher calls, and the fields
 * configurationSettings, settingsWindow, LastTruncationDate and daysSinceLastTruncate carry state
 * from Load to the save.
 */
namespace Pelvera.SPInsight.UserControls
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Data;
    using System.Data.Entity;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Net;
    using System.Text.RegularExpressions;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Input;

    using Pelvera.SPInsight.Common;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Pages;
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Dialogs;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;

    public partial class SqlSettingsView : Page
    {
        public string _treeViewObjectType;
        public TreeViewItemData _item;
        /// <summary>
        /// Set by the MainWindow constructor. _actions is the same window seen through IActions,
        /// and btCloseTab_Click uses it to close the hosting tab.
        /// </summary>
        public MainWindow _mainWindow;
        public IActions _actions;
        /// <summary>
        /// Date of the last log shrink, copied from the configuration by Load. Its default,
        /// DateTime.MinValue, means no date is recorded, so the next save with the box checked
        /// shrinks at once.
        /// </summary>
        public DateTime LastTruncationDate = new DateTime();
        /// <summary>
        /// Day threshold copied from the saved settings by Load. A save shrinks the log once at
        /// least this many whole days have passed since LastTruncationDate, so the value typed into
        /// numDays only counts from the following save.
        /// </summary>
        public int daysSinceLastTruncate;
        private NetworkCredential savedCredential;
        /// <summary>
        /// Used by Load to look up a stored profile and its password for the saved SQL user name.
        /// </summary>
        private CommonFunctions commonFunctions = new CommonFunctions();
        /// <summary>
        /// Backing list for cmbUserName. LoadProfiles clears and refills this same instance rather
        /// than replacing it.
        /// </summary>
        private ObservableCollection<string> profileAccounts = new ObservableCollection<string>();

        /// <summary>
        /// Used without a host dialog, so settingsWindow stays null. Load runs at once, and any
        /// exception from it or from InitializeComponent is logged rather than thrown.
        /// </summary>
        public SqlSettingsView()
        {
            try
            {
                InitializeComponent();
                Load();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SqlSettingsView()", ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// Hosts the page in the main window. Load is not called here, and SettingsView_Loaded only
        /// calls it when settingsWindow is set, so the form starts from the Loaded defaults.
        /// </summary>
        public SqlSettingsView(MainWindow mainWindow)
        {
            try
            {
                InitializeComponent();
                _mainWindow = mainWindow;
                _actions = mainWindow;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SqlSettingsView()-1", ex.Message, ex.StackTrace);
            }
        }

        /// <summary>
        /// creates a new instance of SqlSettingsView
        /// </summary>
        public SqlSettingsView(Pelvera.SPInsight.Dialogs.SQLSettings settingsWindow)
        {
            try
            {
                InitializeComponent();
                // Keeps the dialog so the save path can fill its grid and close it, and so
                // SettingsView_Loaded can read _isLoadNeeded to decide whether to call Load.
                this.settingsWindow = settingsWindow;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SqlSettingsView()-2", ex.Message, ex.StackTrace);
            }
        }

        #region  button Events

        /// <summary>
        /// Cancel the updated SQl settings 
        /// </summary>
        private void btClose_Click(object sender, RoutedEventArgs e)
        {
            // Closes the dialog and clears Home.settingsWindow, the same reset that
            // LoadFavouriteStackPanel does after a successful save.
            settingsWindow.Close();
            Home app = Application.Current.MainWindow as Home;
            app.settingsWindow = null;
        }

        /// <summary>
        /// Gets the SQL settings for Display
        /// </summary>
        public void Load()
        {
            // CreateInstance(false) either returns stored settings, which fill the form, or null,
            // in which case the else branch sets the static path and creates an instance with true
            // without touching the form.
            configurationSettings = ConfigurationSettings.CreateInstance(false);
            if (configurationSettings != null)
            {
                settingsPanel.Visibility = Visibility.Visible;
                detailsPanel.Visibility = Visibility.Collapsed;
                // These two values drive the shrink decision in SaveSQLSettings. They come from
                // the stored settings, not from the form.
                LastTruncationDate = configurationSettings.SourceSQL.LastTruncationDate;
                daysSinceLastTruncate = configurationSettings.SourceSQL.DaysSinceLastTruncation;
                string authenticationType = configurationSettings.SourceSQL.AuthenticationMode;
                string serverName = configurationSettings.SourceSQL.ServerName;
                string databaseName = configurationSettings.SourceSQL.DatabaseName;
                // The same server and database names go both to the btSqlHost/btDataBaseName
                // controls and to the editable text boxes below.
                btSqlHost.Text = serverName;
                btDataBaseName.Text = databaseName;
                txtDatabaseName.Focus();
                btAuthenMode.Text = authenticationType;
                userNamePanel.Visibility = Visibility.Collapsed;
                // After a load the server box can't be edited. It is drawn with a fixed background
                // brush and 0.7 opacity, while database, authentication and credentials stay
                // editable.
                txtServerName.IsReadOnly = true;
                System.Windows.Media.BrushConverter converter = new System.Windows.Media.BrushConverter();
                txtServerName.Background = (System.Windows.Media.Brush)converter.ConvertFromString("#E8ECEB");
                txtServerName.Opacity = 0.7;
                txtServerName.Text = serverName;
                txtDatabaseName.Text = databaseName;
                numDays.NumValue = configurationSettings.SourceSQL.DaysSinceLastTruncation;
                // Only the exact text "Windows Authentication" selects index 0 and disables the
                // credential controls. Any other stored mode, including an empty one, selects
                // index 1 and shows the user name panel.
                if (authenticationType == "Windows Authentication")
                {
                    authenMode.SelectedIndex = 0;
                    cmbUserName.IsEnabled = false;
                    btPassword.IsEnabled = false;
                }
                else
                {
                    userNamePanel.Visibility = Visibility.Visible;
                    txtUserName.Text = configurationSettings.SourceSQL.Username;
                    txtServerName.Focus();
                    authenMode.SelectedIndex = 1;
                    cmbUserName.Text = configurationSettings.SourceSQL.Username;
                    // The password is filled in one of three ways. A stored profile for the user
                    // supplies its real password. Without one, skipPassword clears the box and
                    // shows "Password is empty.". Otherwise the box gets the literal "Stored
                    // Credential", which SaveSQLSettings later swaps for a resolved password.
                    if (commonFunctions.IsProfileExists(configurationSettings.SourceSQL.Username))
                        btPassword.Password = ((NetworkCredential)commonFunctions.GetNetworkCredential(configurationSettings.SourceSQL.Username)).Password;
                    else if (skipPassword)
                    {
                        btPassword.Password = "";
                        btPassword.Focus();
                        sqlSetMsgP.Visibility = Visibility.Visible;
                        txtsqsetMsg.Text = "Password is empty.";
                    }
                    else
                        btPassword.Password = "Stored Credential";
                }
                // The checkbox mirrors the stored IsTruncationDisabled flag, and SaveSQLSettings
                // writes the box's state back to that same flag.
                if (configurationSettings.SourceSQL.IsTruncationDisabled == true)
                {
                    checkDisableTruncation.IsChecked = true;
                }
                else
                {
                    checkDisableTruncation.IsChecked = false;
                }

            }
            else
            {
                // The static path is set before CreateInstance(true) runs, so the new instance is
                // created after the path change.
                ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
                configurationSettings = ConfigurationSettings.CreateInstance(true);
            }
        }

        /// <summary>
        /// Establish SQL connection
        /// </summary>
        /// <param name="sqlAuthentication"></param>
        /// <param name="sqlServerName"></param>
        /// <param name="sqlUserName"></param>
        /// <param name="sqlPassword"></param>
        /// <returns></returns>
        private bool EstablishSqlConnection(string sqlAuthentication, string sqlServerName, string sqlUserName, string sqlPassword)
        {
            // Tests the server and credentials by opening and closing a connection to master, so
            // the result doesn't depend on whether the configured database exists. It returns
            // false when the open throws. It also returns false when the authentication text
            // matches neither known mode, because then no connection is built.
            SqlConnection sqlConnection = null;
            bool bConnectionOpened = false;
            try
            {
                SqlConnectionStringBuilder connectionStringBuilder = new SqlConnectionStringBuilder();
                connectionStringBuilder.DataSource = sqlServerName;
                connectionStringBuilder.InitialCatalog = "master";
                // The mode strings must match the combo box item text exactly. For example,
                // "Windows Authentication" uses integrated security and ignores the user name and
                // password.
                if (sqlAuthentication == "Windows Authentication")
                {
                    connectionStringBuilder.IntegratedSecurity = true;
                    sqlConnection = new SqlConnection(connectionStringBuilder.ConnectionString);
                }
                else if (sqlAuthentication == "SQL Server Authentication")
                {
                    connectionStringBuilder.UserID = sqlUserName;
                    connectionStringBuilder.Password = sqlPassword;
                    sqlConnection = new SqlConnection(connectionStringBuilder.ConnectionString);
                }
                if (sqlConnection != null)
                {
                    // Any exception from Open, such as a bad server name or a login failure, is
                    // caught below and turned into false. The finally block closes the connection
                    // whether or not the open succeeded.
                    sqlConnection.Open();
                    if (sqlConnection.State == ConnectionState.Open)
                    {
                        bConnectionOpened = true;
                    }
                }
            }
            catch (Exception)
            {
                bConnectionOpened = false;
            }
            finally
            {
                if (sqlConnection != null)
                    sqlConnection.Close();
            }
            return bConnectionOpened;
        }

        /// <summary>
        /// Started without waiting. It shows a single row for the settings being saved in the
        /// dialog's grid, with its progress indicator visible. It needs settingsWindow to be set,
        /// as it is by the SQLSettings constructor.
        /// </summary>
        public void AddSqlSettings()
        {
            Task.Run(async () =>
            {
                // Each call starts a new collection, so the grid holds exactly the row added by
                // the latest call.
                settingsWindow.sqlServerDetails.SqlSettingsCollection = new ObservableCollection<SQLSettingsViewModel>();
                SQLSettingsViewModel sqlSetting = new SQLSettingsViewModel();

                ComboBoxItem authenticationMode = null;
                string sqlServerName = "";
                string dataBaseName = "";
                string userName = "";
                string password = "";
                string authentication = "";
                // The DispatcherOperation is awaited, so these locals are filled on the UI thread
                // before the row is built from them. Values are TrimStart-ed only, so trailing
                // spaces are kept.
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    sqlSetMsgP.Visibility = Visibility.Hidden;
                    authenticationMode = authenMode.SelectedItem as ComboBoxItem;
                    sqlServerName = txtServerName.Text.TrimStart();
                    dataBaseName = txtDatabaseName.Text.TrimStart();
                    userName = cmbUserName.Text.TrimStart();
                    password = btPassword.Password.TrimStart();
                    authentication = authenticationMode.Content.ToString();
                }));

                sqlSetting.IsProgressNeeded = Visibility.Visible;
                sqlSetting.AuthenticationType = authentication;
                sqlSetting.DataBaseName = dataBaseName;
                sqlSetting.ServerName = sqlServerName;
                // For Windows authentication the row shows the local account name instead of
                // whatever is typed in the user box.
                if (authentication == "SQL Server Authentication")
                {
                    sqlSetting.UserName = userName;
                }
                else
                {
                    sqlSetting.UserName = System.Environment.UserName;
                }
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    settingsWindow.sqlServerDetails.SqlSettingsCollection.Add(sqlSetting);
                    // ItemsSource is set again because the collection object was replaced above.
                    settingsWindow.sqlServerDetails.sqlSettingsGrid.ItemsSource = settingsWindow.sqlServerDetails.SqlSettingsCollection;
                }));
            });
        }
        #region Events

        /// <summary>
        /// Save the Sql settings
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btSaveSettings_Click(object sender, RoutedEventArgs e)
        {
            SaveSQLSettings();
        }

        /// <summary>
        /// The whole save runs on a thread-pool task, so btSaveSettings_Click returns at once and
        /// any exception is logged, not thrown. Steps in order: keep the old database name,
        /// validate, add the grid row, read the form, rename if needed, reload the settings,
        /// resolve the password, test the connection, save, shrink if due, save the shrink fields,
        /// then close and refresh.
        /// </summary>
        private void SaveSQLSettings()
        {
            System.Threading.Tasks.Task.Run(async () =>
            {
                try
                {
                    // Captured before anything below reloads configurationSettings, so it is the
                    // database name the stored settings held when the save started.
                    string previousDatabase = "";
                    if (configurationSettings != null)
                    {
                        previousDatabase = configurationSettings.SourceSQL.DatabaseName;
                    }

                    // Validate has already shown its message and hidden the progress panel when it
                    // returns false.
                    if (!await Validate())
                    {
                        return;
                    }

                    AddSqlSettings();

                    ComboBoxItem authenticationMode = null;
                    string sqlServerName = "";
                    string dataBaseName = "";
                    string userName = "";
                    string password = "";
                    string authentication = "";
                    string originalPassword = "";
                    // The form is read again here because AddSqlSettings runs on its own task and
                    // does not hand its values back.
                    await this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        progressPanel.Visibility = Visibility.Visible;
                        authenticationMode = authenMode.SelectedItem as ComboBoxItem;
                        sqlServerName = txtServerName.Text.TrimStart();
                        dataBaseName = txtDatabaseName.Text.TrimStart();
                        userName = cmbUserName.Text.TrimStart();
                        password = btPassword.Password.TrimStart();
                        authentication = authenticationMode.Content.ToString();
                    }));

                    // Set once the rename is sent, so only a failed rename stops the save; a
                    // failure to reach the previous database still lets new settings be saved.
                    bool renaming = false;
                    try
                    {
                        // The database is renamed before the configuration is saved
                        if (configurationSettings != null)
                        {
                            var dbConnectionString = new DBConnectionString();
                            string connectionString = dbConnectionString.GetConnectionString();
                            // A rename needs a connection string, a stored previous name and an
                            // existing database behind that string. The names are compared after
                            // Trim, so a stored "Data1 " and a typed "Data1" count as equal and
                            // nothing is renamed.
                            if (connectionString != string.Empty && previousDatabase != string.Empty)
                            {

                                if (Database.Exists(connectionString))
                                {
                                    if (previousDatabase.Trim() != dataBaseName.Trim())
                                    {
                                        renaming = true;
                                        using (var sqlCon = new SqlConnection(connectionString))
                                        {
                                            await sqlCon.OpenAsync();
                                            // One batch, run in order. It sets the old database to
                                            // single-user, which ends other sessions and rolls
                                            // back their open transactions, renames it, and then
                                            // sets multi-user under the new name.
                                            // EscapeSqlIdentifier keeps each name inside its
                                            // brackets.
                                            var sqlCommandString = "ALTER DATABASE [" + EscapeSqlIdentifier(previousDatabase) +
                                                                   "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE "
                                                                   + "ALTER DATABASE [" + EscapeSqlIdentifier(previousDatabase) +
                                                                   "] modify name=[" + EscapeSqlIdentifier(dataBaseName) + "] "
                                                                   + "ALTER DATABASE [" + EscapeSqlIdentifier(dataBaseName) +
                                                                   "] SET MULTI_USER WITH ROLLBACK IMMEDIATE";
                                            using (var sqlCommand = new SqlCommand(sqlCommandString, sqlCon))
                                            {
                                                await sqlCommand.ExecuteNonQueryAsync();
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SaveSQLSettings()", ex.Message);
                        if (renaming)
                        {
                            // Not awaited. The task returns at once while the dispatcher shows the
                            // message and hides the progress panel.
                            this.Dispatcher.BeginInvoke(new Action(() =>
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = ex.Message;
                                progressPanel.Visibility = Visibility.Hidden;
                            }));
                            return;
                        }
                    }

                    //Reload Configration to get updated previous DB name.
                    configurationSettings = ConfigurationSettings.CreateInstance(true);
                    // "Stored Credential" is the placeholder set by Load or by
                    // cmbUserName_SelectionChanged. If a profile exists for the user, the
                    // Credentials property supplies the password. If not, the placeholder text
                    // itself becomes the password.
                    NetworkCredential credential = null;
                    if (password == "Stored Credential")
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            // Resolved inside the dispatcher because the Credentials property
                            // reads cmbUserName and btPassword.
                            if (ProfileManagerBase.IsProfileExists(userName))
                            {
                                credential = (NetworkCredential)(Credentials);
                                originalPassword = credential.Password;
                            }
                            else
                            {
                                credential = new NetworkCredential(userName, password);
                                originalPassword = credential.Password;
                            }
                        }));
                    }
                    else
                    {
                        // Dispatcher.Invoke blocks this task until the UI thread returns the box
                        // text. Unlike the captured password, this value is not TrimStart-ed.
                        originalPassword = this.Dispatcher.Invoke(() => btPassword.Password);
                    }

                    // A failed connection test saves nothing, and the else branch chooses the
                    // message to show.
                    if (EstablishSqlConnection(authentication, sqlServerName, userName, originalPassword))
                    {
                        bool needtoTruncate = false;
                        Home home = null;
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            // A shrink is due when the box is checked and either no date is
                            // recorded or the whole calendar days since it reach the threshold.
                            // Example: last shrink on the 1st, today the 11th, threshold 10: 10 >=
                            // 10, so it is due. On the 10th it is 9 < 10, so it isn't.
                            if (checkDisableTruncation.IsChecked.Value)
                            {
                                if (LastTruncationDate != DateTime.MinValue)
                                {
                                    if (DateTime.Now.Date.Subtract(LastTruncationDate.Date).Days >= daysSinceLastTruncate)
                                        needtoTruncate = true;
                                }
                                else
                                    needtoTruncate = true;
                            }
                            // Kept as the owner window for the error message boxes shown by the
                            // shrink steps below.
                            home = Application.Current.MainWindow as Home;
                        }));

                        // The connection settings are saved before any shrink runs, and shrink
                        // errors are caught, so a failing shrink does not undo this save.
                        configurationSettings.SourceSQL.AuthenticationMode = authentication.ToString();
                        configurationSettings.SourceSQL.ServerName = sqlServerName;
                        configurationSettings.SourceSQL.DatabaseName = dataBaseName;
                        if (authentication.ToString() == "SQL Server Authentication")
                        {
                            configurationSettings.SourceSQL.Username = userName;
                            // Stores the user together with the resolved password as a profile, so
                            // it can be looked up by user name later.
                            ProfileManagerBase.AddProfile(userName, originalPassword);
                        }
                        else
                        {
                            // For Windows authentication the local account name is saved as the
                            // user, without a domain.
                            configurationSettings.SourceSQL.Username = System.Environment.UserName;
                        }
                        configurationSettings.Save();

                        if (needtoTruncate)
                        {
                            try
                            {
                                DBConnectionString dbConnectionString = new DBConnectionString();
                                string connectionString = dbConnectionString.GetConnectionString();
                                if (connectionString != string.Empty)
                                {
                                    // Two separate attempts, each with its own try. The first sets
                                    // SIMPLE recovery, shrinks the "<database>_log" file and sets
                                    // FULL recovery again. The second shrinks file id 1 of the
                                    // connection's current database, first TRUNCATEONLY and then a
                                    // normal shrink. A failure in either shows a message box and
                                    // does not stop the other.
                                    if (Database.Exists(connectionString))
                                    {
                                        try
                                        {
                                            using (var sqlCon = new SqlConnection(connectionString))
                                            {
                                                await sqlCon.OpenAsync();
                                                // For a database named Stats the log file shrunk is
                                                // "Stats_log". The name is escaped the same way in
                                                // all three statements.
                                                var sqlCommandString = "ALTER DATABASE [" + EscapeSqlIdentifier(dataBaseName) +
                                                                       "] SET RECOVERY SIMPLE "
                                                     + "DBCC SHRINKFILE ( [" + EscapeSqlIdentifier(dataBaseName) + "_log]) "
                                                     + "ALTER DATABASE [" + EscapeSqlIdentifier(dataBaseName) + "] SET RECOVERY FULL ";
                                                using (var sqlCommand = new SqlCommand(sqlCommandString, sqlCon))
                                                {
                                                    await sqlCommand.ExecuteNonQueryAsync();
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            // Not awaited, so the second shrink attempt starts
                                            // while the message is still queued.
                                            this.Dispatcher.BeginInvoke(new Action(() =>
                                            {
                                                MessageBox.Show(home, ex.Message, Pelvera.SPInsight.Core.Common.Product.Name == null ? "Dockit SharePoint Manager" : Pelvera.SPInsight.Core.Common.Product.Name, MessageBoxButton.OK, MessageBoxImage.Error);
                                            }));
                                        }
                                        try
                                        {
                                            using (var sqlCon = new SqlConnection(connectionString))
                                            {
                                                await sqlCon.OpenAsync();
                                                var sqlCommandString = "DBCC SHRINKFILE(1, TRUNCATEONLY) DBCC SHRINKFILE(1)";
                                                using (var sqlCommand = new SqlCommand(sqlCommandString, sqlCon))
                                                {
                                                    await sqlCommand.ExecuteNonQueryAsync();
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            this.Dispatcher.BeginInvoke(new Action(() =>
                                            {
                                                MessageBox.Show(home, ex.Message, Pelvera.SPInsight.Core.Common.Product.Name == null ? "Dockit SharePoint Manager" : Pelvera.SPInsight.Core.Common.Product.Name, MessageBoxButton.OK, MessageBoxImage.Error);
                                            }));
                                        }
                                        // Set once the database is found to exist, even if one or
                                        // both shrinks failed. It is written to SourceSQL below.
                                        LastTruncationDate = DateTime.Now;
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // Catches errors from getting the connection string or checking
                                // that the database exists. This message box uses Product.Name as
                                // its caption with no fallback.
                                this.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    MessageBox.Show(home, ex.Message, Pelvera.SPInsight.Core.Common.Product.Name, MessageBoxButton.OK, MessageBoxImage.Error);
                                }));
                            }

                        }
                        // Written whether or not a shrink ran. If none ran, the field keeps the
                        // value it already held.
                        configurationSettings.SourceSQL.LastTruncationDate = LastTruncationDate;
                        bool truncateDisabled = false;
                        int daysSinceLastTransaction = 0;
                        // The box state and the numDays value are read only now, after the shrink
                        // decision, so this save used the loaded threshold.
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            truncateDisabled = checkDisableTruncation.IsChecked.Value;
                            daysSinceLastTransaction = numDays.NumValue;
                        }));
                        if (truncateDisabled)
                        {
                            configurationSettings.SourceSQL.IsTruncationDisabled = true;
                        }
                        else
                        {
                            configurationSettings.SourceSQL.IsTruncationDisabled = false;
                        }
                        configurationSettings.SourceSQL.DaysSinceLastTruncation = daysSinceLastTransaction;
                        // Second save of the same settings object, now including the truncation
                        // fields.
                        configurationSettings.Save();
                        // Closes the dialog and refreshes the main window. It runs only after a
                        // successful connection test.
                        await Task.Run(() => LoadFavouriteStackPanel());
                    }
                    else
                    {
                        // Each matching branch writes to the same message text, so the last one
                        // set is what stays visible. The final if/else chain always sets one, with
                        // "Could not connect to SQL server" as the fallback.
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            if (authenticationMode.Content.ToString() == "Windows Authentication" && txtDatabaseName.ToString() == "" && txtDatabaseName.ToString() == null)
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "Database name is blank or invalid";
                                progressPanel.Visibility = Visibility.Hidden;
                            }
                            if (authenticationMode.Content.ToString() == "SQL Server Authentication" && txtDatabaseName.ToString() == null && txtDatabaseName.ToString() == "")
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "Database name is blank or invalid";
                                progressPanel.Visibility = Visibility.Hidden;
                            }

                            if (authenticationMode.Content.ToString() == "Windows Authentication" && sqlServerName == "")
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "SQL Server name is missing or invalid";
                                progressPanel.Visibility = Visibility.Hidden;
                            }
                            else if (authenticationMode.Content.ToString() == "SQL Server Authentication" && sqlServerName == "")
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "SQL Server name is missing or invalid";
                                progressPanel.Visibility = Visibility.Hidden;
                            }
                            else if (authenticationMode.Content.ToString() == "SQL Server Authentication" && sqlServerName != "" && userName == "" || password == "")
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "User name is empty";
                                progressPanel.Visibility = Visibility.Hidden;
                            }
                            else
                            {
                                sqlSetMsgP.Visibility = Visibility.Visible;
                                txtsqsetMsg.Text = "Could not connect to SQL server";
                                progressPanel.Visibility = Visibility.Hidden;
                            }
                        }));
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SaveSQLSettings()", ex.Message);
                }
            });
        }

        /// <summary>
        /// Doubles each ']' so a name can sit inside [ ] in the batches above. For example, "a]b"
        /// becomes "a]]b". Null is returned as null.
        /// </summary>
        private static string EscapeSqlIdentifier(string name)
        {
            return name == null ? null : name.Replace("]", "]]");
        }

        /// <summary>
        /// The checks run on the UI thread and the operation is awaited, so result is final when it
        /// is returned. Whitespace-only text counts as empty. Only the first of server or database
        /// name gets a message. For SQL Server authentication (index 1) the user/password check
        /// runs after that, and its message replaces any earlier one. Any exception is logged and
        /// returns false.
        /// </summary>
        internal async System.Threading.Tasks.Task<bool> Validate()
        {
            bool result = true;
            try
            {
                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (txtServerName.Text.Trim() == "")
                    {
                        sqlSetMsgP.Visibility = Visibility.Visible;
                        txtsqsetMsg.Text = "SQL Server name is missing or invalid";
                        progressPanel.Visibility = Visibility.Hidden;
                        result = false;
                    }
                    else if (txtDatabaseName.Text.Trim() == "")
                    {
                        sqlSetMsgP.Visibility = Visibility.Visible;
                        txtsqsetMsg.Text = "Database Name is blank or invalid";
                        progressPanel.Visibility = Visibility.Hidden;
                        result = false;
                    }
                    if (authenMode.SelectedIndex == 1)
                    {
                        if (cmbUserName.Text.Trim() == "")
                        {
                            sqlSetMsgP.Visibility = Visibility.Visible;
                            txtsqsetMsg.Text = "User name is empty";
                            progressPanel.Visibility = Visibility.Hidden;
                            result = false;
                        }
                        else if (btPassword.Password.Trim() == "")
                        {
                            sqlSetMsgP.Visibility = Visibility.Visible;
                            txtsqsetMsg.Text = "Password is empty.";
                            progressPanel.Visibility = Visibility.Hidden;
                            result = false;
                        }
                    }
                }));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "Validate()", ex.Message);
                result = false;
            }
            return result;
        }

        #endregion

        #endregion end

        /// <summary>
        /// Toggles the drop-down of the ComboBox whose template holds the clicked Border. A click
        /// from any other element does nothing.
        /// </summary>
        private async void combobox_mousedown(object sender, MouseButtonEventArgs e)
        {
            await this.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (sender is Border && ((Border)sender).TemplatedParent is ComboBox)
                {
                    ComboBox combo = (ComboBox)(((Border)sender).TemplatedParent);
                    if (combo.IsDropDownOpen)
                        combo.IsDropDownOpen = false;
                    else
                        combo.IsDropDownOpen = true;
                }
            }));
        }

        /// <summary>
        /// Sets the defaults on each load: first profile, SQL Server authentication, 10 days and
        /// the box checked. Load runs afterwards, and only when the dialog asks for it, so stored
        /// settings replace those defaults. LoadProfiles runs first so that index 0 exists, because
        /// the list always holds the current domain user.
        /// </summary>
        private void SettingsView_Loaded(object sender, RoutedEventArgs e)
        {
            LoadProfiles();
            cmbUserName.SelectedIndex = 0;
            authenMode.SelectedIndex = 1;
            numDays.NumValue = 10;
            checkDisableTruncation.IsChecked = true;
            txtServerName.Focus();
            if (settingsWindow != null && settingsWindow._isLoadNeeded)
            {
                Load();
            }
            // Hidden last, after any Load, so no progress indicator shows before a save starts.
            progressPanel.Visibility = Visibility.Hidden;
        }

        private void clsStvw_Click(object sender, RoutedEventArgs e)
        {

            // Returns from the details view to the settings form.
            detailsPanel.Visibility = Visibility.Collapsed;
            settingsPanel.Visibility = Visibility.Visible;
        }

        private void btCloseTab_Click(object sender, RoutedEventArgs e)
        {
            // Works only when the page was built with a MainWindow and sits directly in a TabItem.
            // Otherwise the click does nothing.
            if (_actions != null)
            {
                TabItem tabItem = this.Parent as TabItem;
                if (tabItem != null)
                {
                    _actions.CloseTab(tabItem, true);
                }
            }
        }

        #region Events
        private void authenMode_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

            // Index 0 is Windows authentication, as Load sets it, so all user name and password
            // controls are disabled. Any other index enables them.
            if (authenMode.SelectedIndex == 0)
            {
                cmbUserName.IsEnabled = false;
                btPassword.IsEnabled = false;
                btUserName.IsEnabled = false;
            }
            else
            {
                cmbUserName.IsEnabled = true;
                btPassword.IsEnabled = true;
                btUserName.IsEnabled = true;
            }
        }

        private void checkDisableTruncation_Checked(object sender, RoutedEventArgs e)
        {
            // Both handlers leave maxdayStack visible. Only numDays' enabled state follows the
            // box.
            if (checkDisableTruncation.IsChecked == true)
            {
                maxdayStack.Visibility = Visibility.Visible;
            }
            numDays.IsEnabled = true;
        }

        private void checkDisableTruncation_Unchecked(object sender, RoutedEventArgs e)
        {
            if (checkDisableTruncation.IsChecked == false)
            {
                maxdayStack.Visibility = Visibility.Visible;
            }
            numDays.IsEnabled = false;
        }

        #endregion

        private void btLoadProfile_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A new popup and profile manager are built on each click, placed against the
                // clicked button. Because the popup is new, toggling IsOpen always opens it, and
                // StaysOpen false closes it on an outside click.
                Popup popup = new Popup();
                Button btn = sender as Button;
                ProfileManagerForSettings profileManager = new ProfileManagerForSettings(popup, this);
                profileManager.Width = 350;
                profileManager.Height = 300;
                profileManager.checkpopuplist.Height = 150;
                profileManager.checkpopuplist.Width = 220;
                profileManager.dpnlstackpopup.Visibility = Visibility.Visible;
                profileManager.dpnlstackpopup.Width = 340;
                profileManager.BorderThickness = new Thickness(1);
                profileManager.profileHeaderPanel.Visibility = Visibility.Visible;
                profileManager.profileFooterPanel.Visibility = Visibility.Visible;
                popup.PlacementTarget = btn;
                popup.Child = profileManager;
                popup.Focusable = true;
                popup.StaysOpen = false;
                popup.IsOpen = !popup.IsOpen;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsview", "btLoadProfile_Click", ex.Message);
            }
        }

        private void DaysBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            try
            {
                // Any text with a non-digit is marked handled and dropped. For example, "12"
                // passes, while "1a" or "-" is rejected.
                Regex regex = new Regex("[^0-9]+");
                e.Handled = regex.IsMatch(e.Text);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "DaysBox_PreviewTextInput", ex.Message);
            }
        }

        private void DaysBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                Key key = e.Key;
                // Only top-row digits, keypad digits and Backspace get through. Every other key,
                // including Delete, the arrow keys and Tab, is marked handled.
                e.Handled = (key < Key.D0 || key > Key.D9) && (key < Key.NumPad0 || key > Key.NumPad9) && key != Key.Back;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "DaysBox_KeyDown()", ex.Message);
            }
        }

        private void Password_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                // Acts only when focus arrives while Tab is held. If no profile exists for the
                // typed user, the box is cleared, which removes a "Stored Credential" placeholder.
                // The text is then selected so typing replaces it.
                if (e.KeyboardDevice.IsKeyDown(Key.Tab))
                {
                    if (!ProfileManagerBase.IsProfileExists(cmbUserName.Text))
                    {
                        btPassword.Password = "";
                    }
                    ((PasswordBox)sender).SelectAll();


                }

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "Password_GotKeyboardFocus()", ex.Message);
            }
        }

        private void cmbUserName_DropDownOpened(object sender, EventArgs e)
        {
            // Reloaded on each open so the list includes profiles added since the last load.
            LoadProfiles();
        }

        private void txtServerName_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Any key in the server or database box hides the last validation or error message.
            sqlSetMsgP.Visibility = Visibility.Hidden;
        }

        private void txtDatabaseName_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            sqlSetMsgP.Visibility = Visibility.Hidden;
        }

        
        #region Private methods

        private ICredentials Credentials
        {
            get
            {
                string domainName = string.Empty;
                string userName = string.Empty;
                string password = btPassword.Password;
                string loginUserName = System.Environment.UserDomainName + "\\" + System.Environment.UserName;

                if (string.Equals(loginUserName, cmbUserName.Text, StringComparison.InvariantCultureIgnoreCase))
                {
                    return CredentialCache.DefaultCredentials;
                }
                else
                {
                    if (string.Compare(btPassword.Tag.ToString(), "STORED_PROFILE_PASSWORD", StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        return ProfileManagerBase.GetNetworkCredential(cmbUserName.Text);

                    }

                    else
                    {

                        // If the name can't be split into user and domain, the failure is logged
                        // and the default credentials are returned instead of an error.
                        if (TaskManagerBase.GetUserAndDomainName(cmbUserName.Text.Trim(), out userName, out domainName))
                        {
                            return new NetworkCredential(userName, password, domainName);
                        }
                        else
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "Credentials", "Due to domain username parse error, default credential is returned");
                            return CredentialCache.DefaultCredentials;
                        }
                    }

                }
            }
            set
            {
                Credentials = value;
            }
        }
        public void LoadProfiles()
        {
            string userName;
            try
            {
                userName = cmbUserName.Text;
                profileAccounts.Clear();
                List<string> profilesList = ProfileManagerBase.GetProfiles(false).ToList<String>();
                profilesList.ForEach(delegate (String profile)
                {
                    profileAccounts.Add(profile);
                });
                string DomainUserName = System.Environment.UserDomainName + "\\" + System.Environment.UserName;
                if (profileAccounts.Where(w => w.Equals(DomainUserName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault() == null)
                    profileAccounts.Insert(0, DomainUserName);
                cmbUserName.ItemsSource = profileAccounts;
                cmbUserName.Text = userName;
            }
            catch (Exception ex)
            {
                sqlSetMsgP.Visibility = Visibility.Visible;
                txtsqsetMsg.Text = ex.Message;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "LoadProfiles()", ex.Message);
            }
        }

        #endregion

        /// <summary>
        /// Picking any entry sets the placeholder text and the tag that SaveSQLSettings and
        /// Credentials treat as "use the stored profile password".
        /// </summary>
        private void cmbUserName_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            btPassword.Password = "Stored Credential";
            btPassword.Tag = "STORED_PROFILE_PASSWORD";
        }
        #region properties

        /// <summary>
        /// Set only by the SQLSettings constructor, and null for the other two constructors.
        /// skipPassword changes how Load fills the password when no profile is found.
        /// </summary>
        internal SQLSettings settingsWindow;
        private ConfigurationSettings configurationSettings;
        internal bool skipPassword = false;
        internal bool haveAgent;

        #endregion end

        /// <summary>
        /// Runs after a successful save. It closes the dialog, clears Home.settingsWindow and
        /// reloads the SQL details tree. It then clears the agents, reloads site collections and
        /// favourite web applications, and expands Favourites when any exist or the SQL servers
        /// expander otherwise. Last, it reloads the agent lists through the closed dialog object,
        /// which settingsWindow still references.
        /// </summary>
        private async System.Threading.Tasks.Task LoadFavouriteStackPanel()
        {
            await this.Dispatcher.BeginInvoke(new Action(CloseSettingsWindow));

            Home home = null;
            await this.Dispatcher.BeginInvoke(new Action(() =>
            {
                try
                {
                    home = Application.Current.MainWindow as Home;
                    home.settingsWindow = null;
                    if (home.tabsMain != null && home.tabsMain.tvSQLsrvdetails != null && home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl != null)
                    {
                        home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.LoadSqlServerDetails(false);
                    }
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "SaveSQLSettings()", ex.Message);
                }
            }));

            // Uses the Home captured in the awaited dispatcher call above, so it is set before
            // this line runs.
            home.HomeViewModel.AgentCollection.Clear();
            try
            {
                if (home.tabsMain != null && home.tabsMain.tvSQLsrvdetails != null && home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl != null)
                {
                    home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.SiteCollectionLoad();
                    home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.FavoriteWebApplicationLoad();
                    // Favourites are expanded only when at least one favourite item loaded.
                    // Otherwise the SQL servers expander is opened and the favourites panel
                    // collapsed.
                    if (home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.FavouriteItems.Count > 0)
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.sqlServersExpander.IsExpanded = false;
                            home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.Favourites.IsExpanded = true;
                            home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.favouritesStackPanel.Visibility = Visibility.Visible;
                        }));
                    }
                    else
                    {
                        await this.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.sqlServersExpander.IsExpanded = true;
                            home.tabsMain.tvSQLsrvdetails.tvSqlDetailsUserControl.favouritesStackPanel.Visibility = Visibility.Collapsed;
                        }));
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SqlSettingsView", "Favourites Check", "SiteCollectionLoad", ex.Message);
            }

            if (settingsWindow != null)
            {
                // Agent details are awaited before the connected agents are loaded.
                await settingsWindow.sqlServerDetails.LoadAgentDetails();
                settingsWindow.sqlServerDetails.LoadConnectedAgents(true, false);
            }
        }

        /// <summary>
        /// Hides the progress panel, expands the dialog's SQL server details and closes the dialog.
        /// Each step is skipped when the dialog or its details control is null.
        /// </summary>
        private void CloseSettingsWindow()
        {
            progressPanel.Visibility = Visibility.Hidden;
            if (settingsWindow != null && settingsWindow.sqlServerDetails != null)
            {
                settingsWindow.sqlServerDetails.sqlServerDetailsExpander.IsExpanded = true;
            }
            if (settingsWindow != null)
                settingsWindow.Close();
        }
    }
}
