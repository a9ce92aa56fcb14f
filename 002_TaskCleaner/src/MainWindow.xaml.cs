/*
 * Runs a three-page uninstall wizard (welcome, cleanup options, cleanup process) inside
 * ContentFrame. Back and Next decide where to go by checking the type of the page currently shown.
 * Finish reads the three option check boxes and drops the database, removes scheduled tasks, data
 * folders and stored user profiles, or sets the flag that App acts on at exit. Window_Loaded must
 * run before any navigation, because it creates the page instances and sets up product info and
 * the error log writer. Each cleanup method catches and logs its own exceptions, so one failed
 * step does not stop the others or the close.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;
using Pelvera.SPInsight.Core.Common;
using System.Data.SqlClient;

using TaskCleaner.Pages;


namespace TaskCleaner
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Created in Window_Loaded and reused, so check box choices survive moving back and forth
        /// between pages.
        /// </summary>
        CleanupOptions cleanupOptionsPage;
        WelcomePageView welcomePage;
        CleanupProcessView cleanupProcessPage;

        /// <summary>
        /// Set by InitializeOwnProductErrorLogWriter; the cleanup methods log through
        /// ErrorLog.ActiveErrorLogWriter instead.
        /// </summary>
        public static IErrorLogWriter errorLogWriter;

        public MainWindow()
        {
            InitializeComponent();
        }

        private void BackButton_Click(object sender, RoutedEventArgs e)
        {
            // From the options page Back returns to the welcome page, which is the first page, so
            // Back is disabled there.
            if (ContentFrame.Content is CleanupOptions)
            {
                HeaderText.Text = "Welcome to Dockit SharePoint Manager Uninstall Wizard";
                ContentFrame.Navigate(welcomePage);
                BackButton.IsEnabled = false;
                return;
            }
            else if (ContentFrame.Content is CleanupProcessView)
            {
                HeaderText.Text = "Step 1 of 2: Cleanup Options";
                // From the process page Back restores the options page and swaps the button states
                // set by Next: Next on, Finish off.
                if (cleanupOptionsPage != null)
                {
                    ContentFrame.Navigate(cleanupOptionsPage);
                    NextButton.IsEnabled = true;
                    this.FinishButton.IsEnabled = false;
                }
            }
        }

        private void NextButton_Click(object sender, RoutedEventArgs e)
        {
            if (ContentFrame.Content is WelcomePageView)
            {
                HeaderText.Text = "Step 1 of 2: Cleanup Options";
                ContentFrame.Navigate(cleanupOptionsPage);
                BackButton.IsEnabled = true;
            }
            else if (ContentFrame.Content is CleanupOptions)
            {
                // True means that none of the three options is checked; only then is the user
                // stopped from moving to the process page.
                bool validateSelection = false;
                if (cleanupOptionsPage != null)
                {
                    // IsChecked is a nullable bool, and .Value throws if a box is in the
                    // indeterminate state.
                    if (!cleanupOptionsPage.RemoveDataCheckBox.IsChecked.Value)
                    {
                        if (!cleanupOptionsPage.UninstallApplicationCheckBox.IsChecked.Value)
                        {
                            if (!cleanupOptionsPage.RemoveDatabaseCheckBox.IsChecked.Value)
                            {
                                validateSelection = true;
                            }
                        }
                    }
                }
                if (validateSelection)
                {
                    System.Windows.MessageBox.Show("Please select a cleanup option to proceed",
                        "Dockit SharePoint Manager", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
                // Reaching the last page enables Finish and disables Next, which is the only way
                // the cleanup in FinishButton_Click becomes reachable.
                HeaderText.Text = "Step 2 of 2: Cleanup Process";
                ContentFrame.Navigate(cleanupProcessPage);
                NextButton.IsEnabled = false;
                this.FinishButton.IsEnabled = true;
            }
        }


        private void FinishButton_Click(object sender, RoutedEventArgs e)
        {
            // The database is dropped first; CleanDatabase reads the database name from
            // configuration, and the data cleanup below deletes the config folder along with the
            // other data folders.
            if (cleanupOptionsPage.RemoveDatabaseCheckBox.IsChecked.Value)
            {
                CleanDatabase();

            }
            if (cleanupOptionsPage.RemoveDataCheckBox.IsChecked.Value)
            {
                // Scheduled tasks are removed before CleanTasksAndHistories because their names
                // are read from the subfolders of TasksFolderPath, which that method deletes.
                CleanScheduleTasks();
                CleanTasksAndHistories();
                CleanStoredUserProfiles();

            }
            if (cleanupOptionsPage.UninstallApplicationCheckBox.IsChecked.Value)
            {
                // Only sets the flag; the uninstall itself is started by App.Application_Exit once
                // Close ends the application.
                TaskCleaner.App.UninstallApplication = true;
            }
            
            Close();
        }

        private void CleanConfigFolder()
        {
            try
            {
                // Deletes the logo file first, then the whole config folder recursively. Any
                // exception is logged and not rethrown.
                if (System.IO.Directory.Exists(TaskManagerBase.ConfigFolderPath))
                {
                    if (System.IO.File.Exists(TaskManagerBase.ConfigFolderPath + "\\logo.png"))
                    {
                        System.IO.File.Delete(TaskManagerBase.ConfigFolderPath + "\\logo.png");
                    }
                    System.IO.Directory.Delete(TaskManagerBase.ConfigFolderPath, true);
                }

            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanScheduleTasks", e);
            }
        }

        private void CleanScheduleTasks()
        {
            //Removing schedule tasks
            try
            {
                string taskname = "";
                // The scheduler must be associated with the product handle and runner path before
                // the IsTaskExists, IsTaskRunning and DeleteTask calls below.
                ScheduleTaskSettings.AssociateProductScheduleHandle(TaskManagerBase.JobSchedulerProgID, TaskManagerBase.JobSchedulerHandle);
                ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath + "\\DockitSPMgrJob.exe";
                if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                {
                    string[] tasks = Directory.GetDirectories(TaskManagerBase.TasksFolderPath);
                    foreach (string task in tasks)
                    {
                        try
                        {
                            // Each subfolder name is taken as a task name, for example a folder
                            // ending in \Tasks\Nightly gives Nightly.
                            taskname = task.Substring(task.LastIndexOf("\\") + 1);
                            // Tasks that are currently running are skipped and left in place. The
                            // inner try lets the loop go on to the next folder after a failure.
                            if (ScheduleTaskSettings.IsTaskExists(taskname, true))
                            {
                                if (!ScheduleTaskSettings.IsTaskRunning(taskname))
                                {
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanScheduleTasks", string.Format("Deleting Schedule Task '{0}'", taskname));
                                    ScheduleTaskSettings.DeleteTask(taskname);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanScheduleTasks", e);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanScheduleTasks", e);
            }
        }

        private void CleanStoredUserProfiles()
        {
            try
            {
                // Only the outer try guards the loop, so an exception on one profile stops removal
                // of the profiles after it.
                string[] globalUsers = ProfileManagerBase.GetProfiles(false);
                for (int i = 0; i < globalUsers.Length; i++)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanScheduleTasks", string.Format("Deleting stored user profile '{0}'", globalUsers[i]));
                    ProfileManagerBase.RemoveProfile(globalUsers[i]);
                }
            }

            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanStoredUserProfiles", e);
            }
        }

        private void CleanTasksAndHistories()
        {
            //Cleaning Settings,Activity Log,Tasks,Task Histories,Backup Folders
            try
            {
                // One try covers all deletions, so the first failure skips every folder after it.
                // Each known subfolder is removed before its parent, which is then deleted
                // recursively.
                CleanConfigFolder();
                if (Directory.Exists(TaskManagerBase.UserAppDataPath))
                {
                    if (Directory.Exists(TaskManagerBase.SettingsFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.SettingsFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.ActivityLogFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.ActivityLogFolderPath, true);
                    }

                    Directory.Delete(TaskManagerBase.UserAppDataPath, true);
                }
                if (Directory.Exists(TaskManagerBase.CommonUserDataPath))
                {
                    if (Directory.Exists(TaskManagerBase.LogFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.LogFolderPath, true);
                    }

                    if (Directory.Exists(TaskManagerBase.TasksFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.TasksFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TaskHistoryFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.TaskHistoryFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.BackupFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.BackupFolderPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TaskAuditsPath))
                    {
                        Directory.Delete(TaskManagerBase.TaskAuditsPath, true);
                    }
                    if (Directory.Exists(TaskManagerBase.TempFolderPath))
                    {
                        Directory.Delete(TaskManagerBase.TempFolderPath, true);
                    }
                    Directory.Delete(TaskManagerBase.CommonUserDataPath, true);
                }
                if (Directory.Exists(TaskManagerBase.CommonAppPath))
                {
                    Directory.Delete(TaskManagerBase.CommonAppPath, true);
                }

            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanTaskandHistories", e);
            }

        }

        private void CleanDatabase()
        {
            try
            {
                
                // The server connection string comes from DBConnectionString; the name of the
                // database to drop comes from ConfigurationSettings.
                Pelvera.SPInsight.Core.Models.DataModels.DBConnectionString dbObject = new DBConnectionString();
                string connectionstring = dbObject.GetConnectionString();
                string approotDbname = "";

                ConfigurationSettings InstanceObject;
                // A failure while reading the database name is logged here and the method
                // continues without it.
                try
                {
                    InstanceObject = ConfigurationSettings.CreateInstance(false);
                    if (InstanceObject != null)
                    {

                        approotDbname = InstanceObject.SourceSQL.DatabaseName;
                    }
                }
                catch (Exception e)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanTaskandHistories", "Database Name", e);

                }
                // Doubling ] keeps the name inside the bracketed identifier, for example a]b
                // becomes [a]]b].
                string quotedDbname = (approotDbname ?? "").Replace("]", "]]");
                SqlConnection sqlconnection = new SqlConnection(connectionstring);
                sqlconnection.Open();
                // Switches to master so that the database being dropped is not the connection's
                // current database.
                sqlconnection.ChangeDatabase("master");
                SqlCommand cmd2 = new SqlCommand("drop database [" + quotedDbname + "]", sqlconnection);

                // SINGLE_USER WITH ROLLBACK IMMEDIATE rolls back and disconnects other sessions,
                // which would otherwise block the DROP; this is why it runs before cmd2 even
                // though cmd2 is built first.
                string Query4Alter = "ALTER DATABASE [" + quotedDbname + "] set single_user with rollback immediate";
                SqlCommand cmdalt = new SqlCommand(Query4Alter, sqlconnection);
                cmdalt.ExecuteNonQuery();
                cmd2.ExecuteNonQuery();
                sqlconnection.Close();
                // Reached only when the ALTER and DROP both succeed; any SQL failure jumps to the
                // catch and leaves the config folder in place.
                if (Directory.Exists(TaskManagerBase.ConfigFolderPath))
                {
                    Directory.Delete(TaskManagerBase.ConfigFolderPath, true);

                }

            }
            catch (Exception e)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "CleanTaskandHistories", e);
            }
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            MessageBoxResult result = System.Windows.MessageBox.Show("Are you sure that you want to cancel the uninstall process?", "Dockit SharePoint Manager",
                  MessageBoxButton.YesNo, MessageBoxImage.Question);
            // Closing here leaves App.UninstallApplication false, so cancelling never starts the
            // uninstall.
            if (result == MessageBoxResult.Yes)
            {
                this.Close();
            }
        }

        private void InitializeProductInfo()
        {
            System.Diagnostics.FileVersionInfo fileVersionInfo = null;
            try
            {
                // Product details come from the running executable's version resource; if that
                // cannot be read, empty values are used so that Product is still set up.
                fileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath);
            }
            catch (Exception ex)
            {
                fileVersionInfo = null;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ApplicationEvents", "InitializeProductInfo", ex.Message);
            }
            if (fileVersionInfo != null)
            {
                Product.InitializeProductInfo(fileVersionInfo);
            }
            else
            {
                Product.InitializeProductInfo("",
                    "", "", "");

            }
        }

        private bool InitializeOwnProductErrorLogWriter()
        {
            // Returns true only when the writer is created and configured; each failure type shows
            // its own blocking message and returns false.
            bool success = false;
            try
            {
                errorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.Txt);
                errorLogWriter.ProductName = Product.ShortName;
                errorLogWriter.ProductLongName = Product.FullName;
                errorLogWriter.ProductVersion = Product.Version;
                errorLogWriter.GatewaySignalName = "Dockit SharePoint Manager Product Log Gateway";
                errorLogWriter.EnableSignaling = true;
                // Logs go to TaskManagerBase.LogFolderPath, one of the folders that
                // CleanTasksAndHistories deletes.
                errorLogWriter.ErrorLogPath = TaskManagerBase.LogFolderPath;
                success = true;
            }
            catch (FileOpenFailedException foex)
            {
                MessageBox.Show(Product.ShortName + " is unable to proceed." + Environment.NewLine + Environment.NewLine +
                    "The following error occurred while opening error log file:" + Environment.NewLine + foex.Message, Product.ShortName, MessageBoxButton.OK, MessageBoxImage.Stop);

            }
            catch (HeaderCheckingFailedException hcex)
            {
                MessageBox.Show(Product.ShortName + " is unable to proceed." + Environment.NewLine + Environment.NewLine +
                    "The following error occurred while retrieving log file header information:" + Environment.NewLine + hcex.Message, Product.ShortName, MessageBoxButton.OK, MessageBoxImage.Stop);

            }
            catch (Exception ex)
            {
                MessageBox.Show(Product.ShortName + " is unable to proceed." + Environment.NewLine + Environment.NewLine +
                    "The following error occurred while creating error log file:" + Environment.NewLine + ex.Message, Product.ShortName, MessageBoxButton.OK, MessageBoxImage.Stop);
            }

            if (success)
            {
                // Rotation limit in bytes: once the current log file's length reaches it, the file
                // is moved aside before new entries are written.
                long lngMaxSize = 26240000L;
                FileInfo fileinfo = null;
                try
                {
                    if (File.Exists(errorLogWriter.ErrorLogFile))
                    {
                        fileinfo = new FileInfo(errorLogWriter.ErrorLogFile);
                        if (fileinfo.Length >= lngMaxSize)
                        {
                            if (!Directory.Exists(errorLogWriter.ErrorLogPath + "\\Backup"))
                            {
                                Directory.CreateDirectory(errorLogWriter.ErrorLogPath + "\\Backup");
                            }
                            // The backup file is named from the current local time in
                            // month_day_year_hour_minute_second form inside a Backup subfolder of
                            // the log path.
                            fileinfo.MoveTo(errorLogWriter.ErrorLogPath + "\\Backup\\" + string.Format("{0:MM_dd_yyyy_HH_mm_ss}", DateTime.Now) + ".txt");
                        }
                    }
                }
                catch (Exception backupEx)
                {
                    // A failed rotation is written to the log itself, and success stays true.
                    errorLogWriter.WriteToLog("MyApplication", "InitializeProductErrorLogWriter", "Backing up log file", backupEx.Message);
                }
                finally
                {
                    fileinfo = null;
                }
            }
            return success;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The pages must exist before Back or Next navigate to them. Product info is set up
            // before the log writer because the writer copies Product's name and version.
            welcomePage = new WelcomePageView();
            cleanupOptionsPage = new CleanupOptions();
            cleanupProcessPage = new CleanupProcessView();
            InitializeProductInfo();
            InitializeOwnProductErrorLogWriter();
        }
    }
}
