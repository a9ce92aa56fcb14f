using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Core.Common;
using Pelvera.SPInsight.Core;
using Microsoft.VisualBasic;
using System.Security.Principal;
using System.Security.AccessControl;
using System.Windows.Threading;
using System.Windows.Navigation;
using System.Text;
using System.Linq;

namespace Pelvera.SPInsight
{
    public partial class App: Application
    {
        public static IErrorLogWriter errorLogWriter = null;
        private static Mutex instance = null;
        private static IStartUp UIUpdater = null;

        #region ElaborateConstructorAndDestructor
        public App()
            : base()
        {
        } //end of constructor
        #endregion ElaborateConstructorAndDestructor



        #region ApplicationEvents
        public static void StartUpCheck(IStartUp UIUpdater)
        {
            App.UIUpdater = UIUpdater;
            
            Environment.CurrentDirectory = System.Windows.Forms.Application.StartupPath;
            string commonUserDataPath = TaskManagerBase.CommonUserDataPath;
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = false;
            InitializeProductInfo();
            if (!InitializeProductErrorLogWriter())
            {
                return;
            }
            if (InitializeLicence())
            {
                UIUpdater.UpdateLicenceUI("", Pelvera.SPInsight.Core.Common.Product.LicenseType, Pelvera.SPInsight.Core.Common.Product.CustomerName);
                if (!CheckMigrationSuiteFiles() || !CheckCOMComponents())
                {
                    UIUpdater.Close();
                    return;
                }
            }
            else
            {
                UIUpdater.UpdateLicenceUI("Invalid", "Invalid", "Invalid");
            }
        }
        internal class SiteItem
        {
            public string Title { get; set; }

            public string Url { get; set; }

            public string Id { get; set; }
        }
        private void ShowDetailedMigrationReport(object sender, ExecutedRoutedEventArgs e)
        {            
        }
        private void DetailedMigrationReport_CanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = true;
        }

        public static bool InitializeLicence()
        {
            try
            {
                return EvalChecker.CheckEval(false, false, null, true);
            }
            catch (Exception ex)
            {
                errorLogWriter.WriteToLog(
                    "AppIntializer",
                    "CheckEval",
                    ex.Message
                );
            }
            return false;
        }

        public static bool CheckMigrationSuiteFiles()
        {
            string missingFiles = null;
            string[] filesToCheck = new string[]{
                                "Pelvera.Windows.Application.dll",
                                "Pelvera.SharePoint.Remoting.dll",
                                "Pelvera.DockitSPMgr.Core.dll",
                                "Pelvera.Windows.Management.dll"
            };
            StringBuilder missingFileNames = new StringBuilder();
            int countMissing = 0;
            foreach (string fileToCheck in filesToCheck)
            {
                if (!File.Exists(fileToCheck))
                {
                    countMissing++;
                    missingFileNames.Append("\t-" + fileToCheck + "\n");
                }
            }
            if (countMissing > 0)
            {
                missingFiles = Product.ShortName + " is unable to proceed. \n\nThe following files are not found: \n" +
                    missingFileNames.ToString();
                System.Windows.Forms.MessageBox.Show(missingFiles, Product.ShortName, 
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                return false;
            }
            return true;
        }

        public static bool CheckCOMComponents()
        {
            object comObject = null;
            string[] ocxsAndDlls = new string[]{
                    "DockitSPMgrScheduleMgr.JobScheduler"
            };
            StringBuilder notFoundComponents = new StringBuilder();
            int countNotFound = 0;
            foreach (string checkFor in ocxsAndDlls)
            {
                try
                {                 
                    comObject = null;
                    comObject = Interaction.CreateObject(checkFor, "");
                    if (comObject == null)
                    {
                        countNotFound++;
                        notFoundComponents.Append("\t-" + checkFor + "\t");
                    }
                }
                catch (Exception ex)
                {
                    countNotFound++;
                    notFoundComponents.Append("\t-" + checkFor + "\t");
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ApplicationEvents", "CheckCOMComponents", ex.Message);
                }
            }

            if (countNotFound > 0)
            {
                System.Windows.Forms.MessageBox.Show(Product.ShortName + " is unable to proceed. \n\n" +
                    " The following components are not found: \n" +
                    notFoundComponents.ToString()
                , Product.ShortName,
                System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                return false;
            }
            return true;
        }
        #endregion ApplicationEvents



        #region MethodsToInitializeProductBasedProperties
        private static void InitializeProductInfo()
        {
            System.Diagnostics.FileVersionInfo fileVersion = null;
            try
            {
                fileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath);
            }
            catch (Exception ex)
            {
                fileVersion = null;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ApplicationEvents", "InitializeProductInfo", ex.Message);
            }
            if (fileVersion != null)
            {
                SPInsight.Core.Common.Product.InitializeProductInfo(fileVersion);
            }
            else
            {
                SPInsight.Core.Common.Product.InitializeProductInfo("", "", "", "");
            }
        }

        private static bool CheckForSingleInstance()
        {
            bool isApplicationNew;
            instance = new Mutex(true, "DockitSPMgr", out isApplicationNew);
            if (!isApplicationNew)
            {
                Application.Current.Shutdown();
            }
            return isApplicationNew;
        }

        private static bool InitializeProductErrorLogWriter()
        {
            bool initializedSuccessfully = false;
            try
            {
                errorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.FixedSizeXml);
                errorLogWriter.ProductName = SPInsight.Core.Common.Product.ShortName;
                errorLogWriter.ProductLongName = SPInsight.Core.Common.Product.FullName;
                errorLogWriter.ProductVersion = SPInsight.Core.Common.Product.Version;
                errorLogWriter.GatewaySignalName = "Data Management Suite Product Log Gateway";
                errorLogWriter.EnableSignaling = true;
                errorLogWriter.ErrorLogPath = TaskManagerBase.LogFolderPath;
                initializedSuccessfully = true;
            }
            catch (FileOpenFailedException opnex)
            {
                System.Windows.Forms.MessageBox.Show(SPInsight.Core.Common.Product.ShortName + " is unable to proceed." +
                System.Environment.NewLine + System.Environment.NewLine +
                "The following error occurred while opening error log file:" + System.Environment.NewLine +
                opnex.Message, SPInsight.Core.Common.Product.ShortName, System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Error);
            }
            catch (HeaderCheckingFailedException hexp)
            {
                System.Windows.Forms.MessageBox.Show(SPInsight.Core.Common.Product.ShortName + " is unable to proceed." +
                System.Environment.NewLine + System.Environment.NewLine +
                "The following error occurred while retrieving log file header information:" + System.Environment.NewLine +
                hexp.Message, SPInsight.Core.Common.Product.ShortName, System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Error);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(SPInsight.Core.Common.Product.ShortName + " is unable to proceed." +
                System.Environment.NewLine + System.Environment.NewLine +
                "The following error occurred while creating error log file:" + System.Environment.NewLine +
                ex.Message, SPInsight.Core.Common.Product.ShortName, System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Error);
            }

            if(initializedSuccessfully)
            {
                System.IO.FileInfo fileInfo = null;
                long fileLengthToBackup = 26240000L; //25MB
                try
                {
                    if (System.IO.File.Exists(App.errorLogWriter.ErrorLogFile))
                    {
                        fileInfo = new FileInfo(App.errorLogWriter.ErrorLogFile);
                        if (fileInfo.Length >= fileLengthToBackup)
                        {
                            if (!System.IO.Directory.Exists(App.errorLogWriter.ErrorLogPath + "\\Backup"))
                            {
                                System.IO.Directory.CreateDirectory(App.errorLogWriter.ErrorLogPath + "\\Backup");
                            }
                            fileInfo.MoveTo(App.errorLogWriter.ErrorLogPath + "\\Backup" + "\\" +
                                String.Format("{0:MM_dd_yyyy_HH_mm_ss}", System.DateTime.Now) + ".txt");
                        }
                    }
                }
                catch (Exception ex)
                {
                    App.errorLogWriter.WriteToLog("MyApplication", "InitializeProductErrorLogWriter",
                    new object[] { "Backing up log file", ex.Message });
                }
                finally
                {
                    fileInfo = null;
                }
            }
            return initializedSuccessfully;
        }
        #endregion MethodsToInitializeProductBasedProperties

        protected override void OnExit(ExitEventArgs e)
        {
            DeleteHubFile();
            base.OnExit(e);
        }

        private void Application_Exit(object sender, ExitEventArgs e)
        {
            ErrorLog.CloseErrorLogWriter(errorLogWriter);
        }

        private static void DeleteHubFile()
        {
            try
            {
                System.IO.File.Delete(Product.HubFilePath);
            }
            catch (Exception errEx)
            {
                errorLogWriter.WriteToLog("MyApplication", "DeleteHubFile()",
                new object[] { "Backing up log file", errEx.Message });
            }
        }

        private static void HandleUnhandledException(object sender, Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs e)
        {
            Exception ex = null;
            try
            {
                ex = e.Exception;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Migration Suite APpEvents", "Unhandledexception", ex.Message);
                System.Windows.Forms.MessageBox.Show("Unhandled exception\r\n" + ex.Message);
            }
            catch (Exception innerEx)
            {
                System.Windows.Forms.MessageBox.Show("Unhandled exception - inner\r\n" + innerEx.Message);
            }
        }

        private void HandleApplicationError(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Exception ex = null;
            try
            {
                ex = e.Exception;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("App", "UnhandledException", ex);
                e.Handled = true;
            }
            catch (Exception)
            {
            }
        }

        private void Application_Navigated(object sender, NavigationEventArgs e)
        {
        }

        #region GeneratedCode
        private bool _contentLoaded;

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }
            _contentLoaded = true;
            this.Startup += new StartupEventHandler(HandleApplicationStartUpEvent);
            this.Exit += new ExitEventHandler(Application_Exit);
            this.DispatcherUnhandledException += new DispatcherUnhandledExceptionEventHandler(HandleApplicationError);
            System.Uri resourceLocater = new System.Uri("/DockitSPMgr;component/app.xaml", System.UriKind.Relative);


            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Application Entry Point.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.STAThreadAttribute()]
        public static void Main()
        {
            App app = new App();
            
            app.InitializeComponent();

            app.Run();
        }
        #endregion GeneratedCode

        private void HandleApplicationStartUpEvent(object sender, System.Windows.StartupEventArgs e)
        {
            try
            {
                if (CheckForSingleInstance())
                {
                    Home mainWindow = new Home();
                    SPInsightStartUp startUpWindow = new SPInsightStartUp();
                    bool? clickedOK = startUpWindow.ShowDialog();
                    mainWindow.Show();
                }
            }
            catch(Exception ex) 
            { 
                if (ErrorLog.ActiveErrorLogWriter != null)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("App", "HandleApplicationStartUpEvent", ex.Message);
                }
                System.Windows.Forms.MessageBox.Show(Product.ShortName + " is unable to proceed.\n\n" + ex.Message, Product.ShortName,
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                Shutdown();
            }

        }

        private static bool isVersionCorrect(string[] args)
        {
            if (args.Length == 1)
            {
                String strPath = args[0];
                if (strPath.Equals(Product.CommonAppDataPath, System.StringComparison.InvariantCultureIgnoreCase))
                {
                    DirectoryInfo dInfo = new DirectoryInfo(strPath);
                    if (dInfo.Exists)
                    {
                        DirectorySecurity dSecurity = dInfo.GetAccessControl();
                        FileSystemAccessRule fileSystemAccessRule = new FileSystemAccessRule(
                                            new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                                            FileSystemRights.Modify,
                                            InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                                            PropagationFlags.InheritOnly, AccessControlType.Allow);
                        dSecurity.AddAccessRule(fileSystemAccessRule);
                        dInfo.SetAccessControl(dSecurity);
                    }

                    return true;
                }
            }

            return false;
        }

        private void AssignClassForShowingTaskDetailedReport(object sender, StartupEventArgs e)
        {
        }
    } //end of class App
}
