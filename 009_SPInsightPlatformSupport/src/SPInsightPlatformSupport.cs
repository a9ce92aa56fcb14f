/*
 * On load, the form sets up logging, looks for a SharePoint assembly under fixed install folders,
 * and starts the matching installer package from the executable's own folder. It then hides
 * itself, waits for that process to exit, and closes. The OK button reaches the same launch path
 * using the combo box's selected index. Any failure is written to the log and not shown to the
 * user.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using LogService = Logging.LogManager;
using BririVan.Core;

namespace SPInsightPlatformSupport
{
    public partial class SPInsightPlatformSupport : Form
    {
        public SPInsightPlatformSupport()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Logging is initialised first because the code that follows writes through the active log
        /// writer.
        /// </summary>
        private void SPInsightPlatformSupport_Load(object sender, EventArgs e)
        {
            try
            {
                InitializeLoggingService();
                SharePointLoad();
            }
            catch (Exception Ex)
            {
                LogService.ActiveLogWriter.WriteLine("SPInsightPlatformSupport", "SPInsightPlatformSupport_Load", new string[1] { Ex.Message });
            }
        }

        /// <summary>
        /// Folders are checked in order 12, 14, 15, 16, and the first one found picks the package
        /// index. If none is found, index 3 is used.
        /// </summary>
        public void SharePointLoad()
        {
            if (File.Exists("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\12\\ISAPI\\Microsoft.SharePoint.dll"))
            {
                ExecuteCommand(0);
            }
            else if (File.Exists("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\14\\ISAPI\\Microsoft.SharePoint.dll"))
            {
                ExecuteCommand(1);
            }
            else if (File.Exists("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\15\\ISAPI\\Microsoft.SharePoint.dll"))
            {
                ExecuteCommand(2);
            }
            else if (File.Exists("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\16\\ISAPI\\Microsoft.SharePoint.dll"))
            {
                ExecuteCommand(3);
            }
            else
            {
                ExecuteCommand(3);
            }
        }

        /// <summary>
        /// Creates the log folder and a log writer named after the product. It returns false if any
        /// step throws, and the exception is swallowed.
        /// </summary>
        private static bool InitializeLoggingService()
        {
            bool ret = false;

            try
            {
                Dictionary<string, string> parameters = new Dictionary<string, string>();
                parameters.Add("Name", _product.ShortName);
                parameters.Add("Version", _product.Version);
                System.IO.Directory.CreateDirectory(_product.LogFilePath);
                LogService.CreateLogWriter(_product.LogFilePath, _product.ShortName, parameters);
                ret = true;
            }
            catch
            { }

            return ret;
        }

        #region Public Properties
        /// <summary>
        /// Reads Application.StartupPath on first access and caches it in the static field for
        /// later reads.
        /// </summary>
        public static string ProgramFilesPath
        {
            get
            {
                if (string.IsNullOrEmpty(_programFilesPath))
                {
                    _programFilesPath = Application.StartupPath;
                }

                return _programFilesPath;
            }
        }
        #endregion

        #region Private Variables
        private static ProductDetails _product = new ProductDetails();
        private static string _programFilesPath = string.Empty;
        #endregion

        #region Public Methods
        /// <summary>
        /// The code chooses a package name from the index, builds its full path next to the running
        /// executable, starts it, and waits for it to exit. The form is then closed whether or not
        /// the launch succeeded.
        /// </summary>
        public void ExecuteCommand(int languageCode)
        {
            try
            {
                string strFilePath = string.Empty;
                string strFileName = string.Empty;
                string msiPath = string.Empty;
                System.Reflection.Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();
                msiPath = assembly.CodeBase;
                msiPath = msiPath.Replace("SPInsightPlatformSupport.exe", "");
                msiPath = msiPath.Substring(8);

                LogService.ActiveLogWriter.WriteLine("ExecuteCommand", "Path", new string[1] { msiPath });
                string commandArguments;
                commandArguments = string.Empty;
                // Indexes 0–2 map to the 2007, 2010 and 2013 packages. Index 3 and any other
                // value, such as -1, map to the 2016 package.
                if (languageCode == 0)
                {
                    strFileName = "Dockit SharePoint Manager Service[2007].msi";
                }
                else if (languageCode == 1)
                {
                    strFileName = "Dockit SharePoint Manager Service[2010].msi";
                }
                else if (languageCode == 2)
                {
                    strFileName = "Dockit SharePoint Manager Service[2013].msi";
                }
                else if (languageCode == 3)
                {
                    strFileName = "Dockit SharePoint Manager Service[2016].msi";
                }
                else
                {
                    strFileName = "Dockit SharePoint Manager Service[2016].msi";
                }

                strFilePath = Path.Combine(msiPath, strFileName);
                // Turns the URI-style forward slashes into Windows path separators.
                strFilePath = strFilePath.Replace("/", "\\");

                commandArguments = "/i \"" + strFilePath + "\"";
                
                LogService.ActiveLogWriter.WriteLine("ExecuteCommand", commandArguments, new string[1] { "process going to start" });
                Process p1 = Process.Start(strFilePath);
                LogService.ActiveLogWriter.WriteLine("ExecuteCommand", "Path", new string[2] { commandArguments, "process started " });
                // The form stays hidden while the installer runs, because WaitForExit blocks this
                // thread until the installer exits.
                this.Hide();
                p1.WaitForExit();
            }
            catch (Exception ex)
            {
                LogService.ActiveLogWriter.WriteLine("ExecuteCommand", "Path", new string[3] { "process stopped due to ", ex.Message, ex.StackTrace });
            }
            Close();
        }
        #endregion

        /// <summary>
        /// If no item is selected, SelectedIndex is -1, so the 2016 package is launched.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e)
        {
            ExecuteCommand(this.sharepointserver.SelectedIndex);
        }
    }
}
