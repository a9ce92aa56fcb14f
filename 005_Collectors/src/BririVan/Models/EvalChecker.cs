/*
 * Drives license and evaluation checks through EvalComponent and publishes the results into static
 * Product fields that other code reads, such as the IsEvalPeriodExpired flag the collector checks
 * before reporting. Activate and CheckEval each configure a fresh component with the product
 * details and the application data folder before asking it anything. CheckEval then either
 * registers the product or queries trial status, shows the license dialog when needed and copies
 * the outcome into Product. The dialog receives two callbacks: OnLicenseActivated raises a static
 * flag, and OnAppDataFolderChange saves a new user data folder and copies the old folder's
 * contents into it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using System.Diagnostics;
using System.IO;
using System.Collections.Generic;


namespace BririVan.Models
{
    public class EvalChecker
    {
        /// <summary>
        /// Full path of the previous data folder, set only when the user agrees to copy while the
        /// service process is running.
        /// </summary>
        private static string strOldAppDataPath = string.Empty;
        /// <summary>
        /// Raised by OnLicenseActivated for evaluation, NFR and consulting activations; Activate
        /// clears it at the start of each run.
        /// </summary>
        private static bool m_UpgradeStartupControlsUI = false;
        /// <summary>
        /// Captured once when the type is initialized, so it keeps the application data path as it
        /// was on first use.
        /// </summary>
        static string EvalFileLocation = AgentBase.CommonAppDataPath;

        /// <summary>
        /// Calls the registration dialog and dialogs necessary to register the license key file
        /// By default checks the eval status and shows the dialog if necessary
        /// </summary>
        public static void Activate(string key, Bitmap productLogo, bool loadstartUp = false)
        {
            bool retVal = false;

            EvalComponent oVssLicense = null;
            m_UpgradeStartupControlsUI = false;
            try
            {
                // Create the top level object       
                oVssLicense = new EvalComponent();
                if (oVssLicense != null)
                {
                    // The component is pointed at the application data folder before any other
                    // call; the Vss.cfg and Vss.lic files read below are expected in the same
                    // folder.
                    oVssLicense.InitControlConfiguration(AgentBase.CommonAppDataPath);

                    oVssLicense.SetProductName(Product.FullName);
                    oVssLicense.SetProductShortName(Product.ShortName);
                    oVssLicense.SetProductVersion(Product.Version);
                    oVssLicense.SetCommentary(Product.CopyRight);
                    oVssLicense.SetApplicationName(Product.ApplicationName, ref retVal);

                    // Runs the registration branch of CheckEval, which repeats the component setup
                    // on its own instance and updates the Product fields.
                    CheckEval(true, false, productLogo);
                    // ReadAllText throws if either license file is missing from the application
                    // data folder; the catch below then shows the creation error message.
                    string strConfigContent = File.ReadAllText(Path.Combine(EvalFileLocation, "Vss.cfg"));
                    string strLicenceContent = File.ReadAllText(Path.Combine(EvalFileLocation, "Vss.lic"));

                    oVssLicense = null;
                }
                else
                {
                    MessageBox.Show("Unable to create evaluation component", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (Exception)
            {
                MessageBox.Show("Unable to create evaluation component", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Callback handed to DisplayDialog. The event type is cast straight to
        /// Product.EvalTypeEnum, so the two enums must share numeric values. Only the three listed
        /// types raise the flag and write a log entry; any other type is ignored.
        /// </summary>
        private static void OnLicenseActivated(EvalComponent.LicenseEventType type, bool PeriodExpired)
        {

            try
            {
                switch ((Product.EvalTypeEnum)type)
                {
                    case Product.EvalTypeEnum.Eval:
                    case Product.EvalTypeEnum.NFRLicense:
                    case Product.EvalTypeEnum.Consulting:
                        m_UpgradeStartupControlsUI = true;

                        ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "OnLicenseActivated", "New document limit was set");

                        break;
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "OnLicenseActivated", ex.Message);

            }

        }

        /// <summary>
        /// Displays the about message and/or shows the evaluation dialog
        /// </summary>
        /// <remarks>
        /// This is defined to have same number of arguments so that it would be
        /// easier to call ShowAboutDialog and CheckEval.
        /// </remarks>
        public static void ShowAboutDialog(bool bShowEvalDialog, Bitmap productLogo, bool loadstartUp = false)
        {
            // Shows the license dialog with the program, application data and user data folders
            // and both callbacks. It does not update the Product fields afterwards.
            EvalComponent oVssLicense = new EvalComponent();

            oVssLicense.DisplayDialog(null, loadstartUp, productLogo, AgentBase.ProgramFilesPath, AgentBase.CommonAppDataPath, AgentBase.CommonUserDataPath, "Dockit SharePoint Manager Service", loadstartUp, OnAppDataFolderChange, OnLicenseActivated, null);

        }
        /// <summary>
        /// Performs the functionality of checking the eval status
        /// </summary>
        public static Boolean CheckEval(bool bRegisterProduct, bool bShowEvalDialog, Bitmap productLogo, bool loadstartUp = false)
        {
            // rc only receives the SetApplicationName result. The method returns
            // IsActivationSucceeded, which stays false on any exception.
            Boolean rc = false;
            Boolean IsActivationSucceeded = false;

            int evalType = 0;

            EvalComponent oVssLicense = null;

            try
            {
                // Create the top level object                
                oVssLicense = new EvalComponent();
                if (oVssLicense != null)
                {
                    String configFilepath = AgentBase.CommonAppDataPath;
                   
                    oVssLicense.InitControlConfiguration(configFilepath);
                    oVssLicense.SetProductName(Product.FullName);
                    oVssLicense.SetProductShortName(Product.ShortName);
                    oVssLicense.SetProductVersion(Product.Version);

                    oVssLicense.SetCommentary("Copyright © 2016 Pelvera Software Systems Private Limited.");
                    oVssLicense.SetCommentary(" All rights reserved.");

                    oVssLicense.SetApplicationName(Product.ApplicationName, ref rc);

                    // Registration path: a zero result from RegisterProduct keeps the evaluation
                    // type already stored in Product, so the later assignment leaves that value
                    // unchanged.
                    if (bRegisterProduct)
                    {
                        evalType = (int)oVssLicense.RegisterProduct();

                        if (evalType == 0)
                        {
                            evalType = (int)Product.EvalType;
                        }
                    }
                    else
                    {
                        try
                        {
                            evalType = (int)oVssLicense.IsProductTrial(Product.ShortName, Product.Version, 1);

                            // Opens the dialog when the trial query returns 0, or when it returns
                            // 1 and bShowEvalDialog is set.
                            if ((bShowEvalDialog && evalType == 1)|| evalType == 0)
                            {
                                oVssLicense.DisplayDialog(null, loadstartUp, productLogo, AgentBase.ProgramFilesPath, AgentBase.CommonAppDataPath, AgentBase.CommonUserDataPath, "Dockit SharePoint Manager Service", loadstartUp, OnAppDataFolderChange, OnLicenseActivated, null);
                            }
                           
                            // Independent of the check above, so a running evaluation can show the
                            // dialog a second time in the same call.
                            if (oVssLicense.IsEvalPeriodOn(Product.ShortName))
                            {
                                oVssLicense.DisplayDialog(null, loadstartUp, productLogo, AgentBase.ProgramFilesPath, AgentBase.CommonAppDataPath, AgentBase.CommonUserDataPath, "Dockit SharePoint Manager Service", loadstartUp, OnAppDataFolderChange, OnLicenseActivated, null);
                            }
                        }
                        catch (Exception)
                        {
                            // A failed trial query only shows a message. Execution continues, and
                            // Product is still updated with evalType as it stood before the
                            // failure, which is 0 if the query itself threw.
                            MessageBox.Show("Evaluation check", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }

                    // Publishes the outcome in the static Product fields; the expired flag set
                    // here is what CommonFunctionsCollector checks before reporting.
                    Product.EvalType = (Product.EvalTypeEnum)evalType;
                    Product.IsEvalPeriodStarted = oVssLicense.IsEvalPeriodStarted();
                    Product.IsEvalPeriodExpired = oVssLicense.IsEvalPeriodExpired();

                    // None fails, Eval and NFRLicense succeed only while the period has not
                    // expired, and every other type, including Consulting, succeeds.
                    switch (Product.EvalType)
                    {
                        case Product.EvalTypeEnum.None:
                            IsActivationSucceeded = false;
                            break;
                        case Product.EvalTypeEnum.Eval:
                        case Product.EvalTypeEnum.NFRLicense:
                            if (!(oVssLicense.IsEvalPeriodExpired()))
                                IsActivationSucceeded = true;
                            break;
                        default:
                            IsActivationSucceeded = true;
                            break;
                    }
                    Product.LicenseType = oVssLicense.GetLicenseType();
                    Product.LicenseDescription = oVssLicense.GetLicenseDescription();
                    Product.LicenseDisplayName = oVssLicense.GetLicenseDisplayName();
                    Product.CustomerName = oVssLicense.GetCustomerName();
                    Product.LicenseEdition = oVssLicense.GetLicenseEdition();
                    
                    Product.LicenseType = oVssLicense.GetLicenseType();
                    Product.EvalTotalPeriod = oVssLicense.GetEvalPeriod().ToString();
                    Product.EvalNthDay = oVssLicense.GetEvalNthDay().ToString();
                    // With a 30-day period on day 12, these read "This is a 30-day evaluation
                    // version of " followed by the full name, and "You are on day '12' of your
                    // '30' day evaluation period."
                    Product.EvalMessage = "This is a " + oVssLicense.GetEvalPeriod().ToString() + "-day evaluation version of " + Product.FullName + ".";
                    Product.EvalDayOnMessage = "You are on day '" + oVssLicense.GetEvalNthDay().ToString() + "' of your '" + oVssLicense.GetEvalPeriod().ToString() + "' day evaluation period.";
                    Product.ValidFromDate = oVssLicense.ValidFromDate();
                    // An empty display name from the component falls back to a fixed label; the
                    // same holds for the Valid Until label below.
                    Product.ValidFromDisplayName = (string.IsNullOrEmpty(oVssLicense.ValidFromDisplayName()) ? "Valid From" : oVssLicense.ValidFromDisplayName());
                    Product.ValidUntilDate = oVssLicense.ValidUntilDate();
                    Product.ValidUntilDisplayName = (string.IsNullOrEmpty(oVssLicense.ValidUntilDisplayName()) ? "Valid Until" : oVssLicense.ValidUntilDisplayName());
                    
                    oVssLicense = null;

                }
                else
                {
                    MessageBox.Show("Unable to create evaluation component", Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
               
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to create evaluation component - " + ex.Message, Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            return IsActivationSucceeded;

        }
        /// <summary>
        /// Handles the change in eval data folders
        /// </summary>
        public static void OnAppDataFolderChange(string oldAppDataPath, string newAppDataPath)
        {
            try
            {
                // Saves the new folder before reading AgentBase.CommonUserDataPath, because that
                // property rereads the configuration file; in the reverse order the old folder
                // would be created and used. The reread also appends the service folder name when
                // the new path lacks it.
                ConfigurationManager.ProductConfig.CommonUserDataPath = newAppDataPath;
                ConfigurationManager.Serialize();
                if (!Directory.Exists(AgentBase.CommonUserDataPath))
                {
                    Directory.CreateDirectory(AgentBase.CommonUserDataPath);
                }
                // Also makes the new folder the process's current directory.
                System.Environment.CurrentDirectory = AgentBase.CommonUserDataPath;

                // Existing data is copied only when the old path ends with the service folder
                // name. Files are copied, not moved, so the old folder keeps its contents.
                if (oldAppDataPath.EndsWith("\\Dockit SharePoint Manager Service", StringComparison.InvariantCultureIgnoreCase))
                {
                    // If the service process is running, or its state could not be read, the user
                    // must confirm before copying. Declining skips the copy but keeps the new
                    // folder setting.
                    if (EnsureApplicationInstanceRunning())
                    {
                        if (DialogResult.Yes == MessageBox.Show("Dockit SharePoint Manager Service Task is currently running. You may not be able to copy all the data to the new location. Do you wish to proceed?" +
                        "Note: You can manually copy all application settings and data later from the old folder location to the new folder location." , "Copy data", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            strOldAppDataPath = new DirectoryInfo(oldAppDataPath).FullName;
                            CopyDirectoryRecursively(new DirectoryInfo(oldAppDataPath), new DirectoryInfo(AgentBase.CommonUserDataPath));
                        }
                    }
                    else
                    {
                        CopyDirectoryRecursively(new DirectoryInfo(oldAppDataPath), new DirectoryInfo(AgentBase.CommonUserDataPath));
                    }
                }
            }
            catch (Exception ex)
            {

                // Any failure, including one while saving the configuration, is shown to the user
                // and logged. The new setting may already be saved when a later step fails.
                MessageBox.Show("The following error has occurred on changing Application Data Folder: " + ex.Message, Product.ShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "OnAppDataFolderChange", ex.Message);
            }
        }

        /// <summary>
        /// Copies the files of src into dest, or moves them when deleteAfterCopy is set, then
        /// recreates each subdirectory under dest and recurses into it. Errors for a single file or
        /// subdirectory are logged and skipped, so the rest still proceeds. CopyTo does not
        /// overwrite, so files already present in dest are left as they were.
        /// </summary>
        private static void CopyDirectoryRecursively(DirectoryInfo src, DirectoryInfo dest, bool deleteAfterCopy = false)
        {
            try
            {
                if (deleteAfterCopy)
                {
                    foreach (FileInfo fi in src.GetFiles())
                    {
                        try
                        {
                            fi.MoveTo(Path.Combine(dest.FullName, fi.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "MoveFiles", fi.FullName, dest.FullName, ex.Message);
                        }
                    }
                }
                else
                {
                    foreach (FileInfo fi in src.GetFiles())
                    {
                        try
                        {
                            fi.CopyTo(Path.Combine(dest.FullName, fi.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "CopyFiles", fi.FullName, dest.FullName, ex.Message);
                        }
                    }
                }

                foreach (DirectoryInfo diSourceSubDir in src.GetDirectories())
                {
                    try
                    {
                        CopyDirectoryRecursively(diSourceSubDir, dest.CreateSubdirectory(diSourceSubDir.Name), deleteAfterCopy);
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "Recursive", diSourceSubDir.FullName, dest.FullName, ex.Message);
                    }
                }

                // Delete the source dir if all the files and folders have been moved
                if (deleteAfterCopy)
                {
                    try
                    {
                        // The source is deleted only when no subdirectories or files remain.
                        // Recursive calls delete emptied subdirectories first, so a fully moved
                        // tree is removed from the bottom up.
                        if (Directory.GetDirectories(src.FullName).Length == 0)
                        {
                            if (Directory.GetFiles(src.FullName).Length == 0)
                            {
                                src.Delete();
                            }
                            else
                            {
                                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", src.FullName, "The directory still contains some files");
                            }

                        }
                        else
                        {
                            ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", src.FullName, "The directory still contains some sub-directories");
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", src.FullName, dest.FullName, ex.Message);
                    }
                }


            }
            catch (Exception ex)
            {
                // Reached when listing src itself fails, for example when it does not exist.
                MessageBox.Show("Unable to copy existing settings to the new location due to the following error" +
                    "\n\n" + ex.Message, Product.ShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "CopyDirectoryRecursively", src.FullName, dest.FullName, ex.Message);
            }
        }

        /// <summary>
        /// Returns true when at least one process with the service's process name exists. Any
        /// exception while querying also returns true, so callers treat an unknown state as running
        /// and ask before copying.
        /// </summary>
        public static bool EnsureApplicationInstanceRunning()
        {
            bool result = false;   // Assume that its not running
            Process[] oProcess = null;
            try
            {
                oProcess = Process.GetProcessesByName("DockitSPMgrService");
                if (oProcess != null)
                {
                    if (oProcess.Length > 0)
                    {
                        result = true;
                    }
                }
            }
            catch (InvalidOperationException cpIEx)
            {
                // Ignore this exception and signal that the application is running
                result = true;
                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "EnsureApplicationInstanceRunning", cpIEx.Message);
            }
            catch (Exception cpEx)
            {
                // Ignore this exception and signal that the application is running
                result = true;
                ErrorLogHost.ErrorLogger.GetLogger().LogError("EvalChecker", "EnsureApplicationInstanceRunning", cpEx.Message);
            }

            return result;
        }
    }
}
