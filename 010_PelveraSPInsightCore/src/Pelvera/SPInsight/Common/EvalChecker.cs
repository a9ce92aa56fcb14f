/*
 * Connects the application to the Vss_LicEvaluation licensing component. Each entry point creates
 * a fresh component instance, configures it from the static Product fields and the TaskManagerBase
 * paths, and then registers, evaluates or shows the about dialog. CheckEval copies the component's
 * status, limits, dates and display text back into Product and returns whether the product may be
 * used, so Product.InitializeProductInfo must run first or null names are passed in. The about
 * dialog receives two callbacks: OnLicenseActivated re-runs CheckEval, and OnAppDataFolderChange
 * migrates the user data folder and points the error log at the new log folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using Pelvera.Windows.Application.Logging;
using VssLic;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Common;

namespace Pelvera.SPInsight.Common
{
    public class EvalChecker
    {
        /// <summary>
        /// Both delegates live in static fields, so the same instances are handed to the component
        /// on every call and stay referenced while the type is loaded.
        /// </summary>
        private static VssLic.Vss_LicEvaluation.AppDataFolderChangeCallback cb = new VssLic.Vss_LicEvaluation.AppDataFolderChangeCallback(OnAppDataFolderChange);
        private static VssLic.Vss_LicEvaluation.LicenseActivatedCallback licenseActivatedCallback = new VssLic.Vss_LicEvaluation.LicenseActivatedCallback(OnLicenseActivated);

        private static void OnLicenseActivated(VssLic.Vss_LicEvaluation.CReturn ret, bool bLicenseActivated)
        {
            try
            {
                // Converts the component's return code to EvalTypeEnum by numeric value, so the
                // two enums must keep matching numbers.
                Pelvera.SPInsight.Core.Common.EvalTypeEnum evalType = (Pelvera.SPInsight.Core.Common.EvalTypeEnum)ret;

                // Refreshes every licence field in Product without registering and without showing
                // a dialog, so anything reading Product afterwards sees the new licence.
                CheckEval(false, false, null);

                // Only these three types set the activated flag and log the new limit. Any other
                // value leaves the flag as it was, with the refreshed fields in place.
                if (evalType == Core.Common.EvalTypeEnum.Eval
                    || evalType == Core.Common.EvalTypeEnum.NFRLicense
                    || evalType == Core.Common.EvalTypeEnum.Consulting
                    )
                {
                    isProductActivated = true;
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "OnLicenseActivated", "New document limit was set");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "OnLicenseActivated", ex.Message);
            }
        }

        /// <summary>
        /// Holds the full path of the folder copied from while the job was running. The handler
        /// parameter of the same name shadows it, hence the class-qualified assignment in
        /// OnAppDataFolderChange.
        /// </summary>
        private static string oldAppDataPath = string.Empty;
        private static bool isProductActivated = false;
        /// <summary>
        /// Captured once when the type initialises, so a later change to
        /// TaskManagerBase.CommonAppDataPath does not change where Activate reads Vss.cfg and
        /// Vss.lic. The component itself, however, is always pointed at the current value.
        /// </summary>
        private static string licFilePath = Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath;

        public static void Activate(string key, Bitmap productLogo, bool loadstartUp = false)
        {
            try
            {
                Vss_LicEvaluation licEval = null;
                bool isCanceled = false;

                // Cleared at the start, so it ends up true only if OnLicenseActivated sets it
                // again.
                isProductActivated = false;
                licEval = new Vss_LicEvaluation();

                if (licEval != null)
                {
                    licEval.SetAppPath(Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath);
                    licEval.ProductLongName = Pelvera.SPInsight.Core.Common.Product.FullName;
                    licEval.ProductShortName = Pelvera.SPInsight.Core.Common.Product.ShortName;
                    licEval.ProductVersion = Pelvera.SPInsight.Core.Common.Product.Version;
                    licEval.ModuleName = Pelvera.SPInsight.Core.Common.Product.ShortName;
                    licEval.SetCopyrightString(Pelvera.SPInsight.Core.Common.Product.CopyRight);
                    licEval.SetProductTitle(Pelvera.SPInsight.Core.Common.Product.ApplicationName, ref isCanceled);

                    var x = Pelvera.SPInsight.Core.Common.Product.EvalType;

                    // With bRegisterProduct true, CheckEval takes the registration branch on its
                    // own new component instance and writes the outcome into Product. The instance
                    // configured above is separate from that one.
                    var status = CheckEval(true, false, productLogo);
                    var vssCfg = System.IO.Path.Combine(licFilePath, "Vss.cfg");
                    // ReadAllText throws if either file is missing or cannot be opened, and the
                    // exception lands in the catch below, which logs it and shows the stop
                    // message.
                    string cfgContent = System.IO.File.ReadAllText(vssCfg);

                    var vssLic = System.IO.Path.Combine(licFilePath, "Vss.lic");
                    string licContent = System.IO.File.ReadAllText(vssLic);

                    licEval = null;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Unable to create evaluation component", Pelvera.SPInsight.Core.Common.Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            catch (Exception eval_ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("MainForm", "AboutMenuItem_Click", eval_ex.Message);
                System.Windows.Forms.MessageBox.Show("Unable to create evaluation component", Pelvera.SPInsight.Core.Common.Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        /// <summary>
        /// Opens the component's about dialog with the three TaskManagerBase folders and both
        /// callbacks. This lets licence activation or a data folder change made from that dialog
        /// reach OnLicenseActivated or OnAppDataFolderChange. Failures are only logged, with no
        /// message to the user.
        /// </summary>
        public static void ShowAboutDialog(bool bShowEvalDialog, Bitmap productLogo, bool loadstartUp = false)
        {
            try
            {
                Vss_LicEvaluation licEval = null;
                licEval = new Vss_LicEvaluation();
                licEval.ShowAboutDialog(null, loadstartUp, productLogo, Pelvera.SPInsight.Core.TaskManagerBase.ProgramFilesPath, Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath, Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath, "Dockit SharePoint Manager", loadstartUp, cb, licenseActivatedCallback, null);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "ShowAboutDialog", ex.Message);
            }
        }

        /// <summary>
        /// Returns true only when the stored status is non-zero and, for Eval and NFRLicense, the
        /// evaluation period has not expired. Product is updated as a side effect whichever branch
        /// produced the status.
        /// </summary>
        public static bool CheckEval(bool bRegisterProduct, bool bShowEvalDialog, Bitmap productLogo, bool loadstartUp = false)
        {
            bool licensed = false;
            bool isCanceled = false;
            string dataSource = string.Empty;
            string licFIlePath = string.Empty; ;
            string cfgFilePath = string.Empty;

            Vss_LicEvaluation licEval = null;
            int iStatus = 0;
            try
            {
                licEval = new Vss_LicEvaluation();

                if (licEval != null)
                {
                    licEval.SetAppPath(Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath);

                    licEval.ProductLongName = Pelvera.SPInsight.Core.Common.Product.FullName;
                    licEval.ProductShortName = Pelvera.SPInsight.Core.Common.Product.ShortName;
                    licEval.ProductVersion = Pelvera.SPInsight.Core.Common.Product.Version;

                    // The log path is passed only when an error log writer exists; otherwise the
                    // property is left unset.
                    if (ErrorLog.ActiveErrorLogWriter != null)
                    {
                        licEval.ProductLogFilePath = ErrorLog.ActiveErrorLogWriter.ErrorLogPath;
                    }

                    licEval.SetCopyrightString("Copyright © 2016 Pelvera Software Systems Private Limited. All rights reserved.");

                    licEval.SetProductTitle(Pelvera.SPInsight.Core.Common.Product.FullName, ref isCanceled);
                    if (bRegisterProduct)
                    {
                        // A zero registration status falls back to the EvalType already stored in
                        // Product, reusing an earlier check's result. For example, a stored Eval
                        // yields the Eval status here.
                        iStatus = (int)licEval.RegisterProduct();
                        if (iStatus == 0)
                        {
                            iStatus = (int)Pelvera.SPInsight.Core.Common.Product.EvalType;
                        }
                    }
                    else
                    {
                        // The third argument is 0 when the about dialog will be shown and 1
                        // otherwise; it depends only on bShowEvalDialog.
                        iStatus = (int)licEval.Evaluation(Pelvera.SPInsight.Core.Common.Product.ShortName, Pelvera.SPInsight.Core.Common.Product.Version, bShowEvalDialog ? (short)0 : (short)1);
                        if (bShowEvalDialog)
                        {
                            licEval.ShowAboutDialog(null, loadstartUp, productLogo, Pelvera.SPInsight.Core.TaskManagerBase.ProgramFilesPath, Pelvera.SPInsight.Core.TaskManagerBase.CommonAppDataPath, Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath, "Dockit SharePoint Manager", loadstartUp, cb, licenseActivatedCallback, null);
                            // Evaluates a second time, after the about dialog call returns, so the
                            // status is read after any change made through the dialog.
                            iStatus = (int)licEval.Evaluation(Pelvera.SPInsight.Core.Common.Product.ShortName, Pelvera.SPInsight.Core.Common.Product.Version, bShowEvalDialog ? (short)0 : (short)1);
                        }
                    }

                    // Stored before the decision below, because that decision reads the status
                    // back from Product.EvalType.
                    Pelvera.SPInsight.Core.Common.Product.EvalType = (Pelvera.SPInsight.Core.Common.EvalTypeEnum)iStatus;
                    Pelvera.SPInsight.Core.Common.Product.IsEvalPeriodStarted = licEval.IsEvalPeriodStarted;
                    Pelvera.SPInsight.Core.Common.Product.IsEvalPeriodExpired = licEval.IsEvalPeriodExpired;
                    Dictionary<string, string> licenseLimit = licEval.LicenseLimit;
                    int count = 0;
                    // Only a records entry that parses as an integer updates RecordCount. For
                    // example, records=2000 sets RecordCount and then MinRecordCount to 2000. A
                    // missing or non-numeric entry keeps the previous RecordCount, which is 0 at
                    // start, and so keeps the 500 default.
                    foreach (KeyValuePair<string, string> pair in licenseLimit)
                    {
                        if (pair.Key == "records" && int.TryParse(pair.Value, out count))
                        {
                            Pelvera.SPInsight.Core.Common.Product.RecordCount = Convert.ToInt32(pair.Value);
                        }
                    }
                    if (Pelvera.SPInsight.Core.Common.Product.RecordCount > 0)
                    {
                        Pelvera.SPInsight.Core.Common.Product.MinRecordCount = Pelvera.SPInsight.Core.Common.Product.RecordCount;
                    }
                    // Status 0 means not licensed. Eval and NFRLicense also need an unexpired
                    // period. Every other non-zero status counts as licensed regardless of expiry.
                    if ((int)Pelvera.SPInsight.Core.Common.Product.EvalType == 0)
                    {
                        licensed = false;
                    }
                    else if (Pelvera.SPInsight.Core.Common.Product.EvalType == EvalTypeEnum.Eval || Pelvera.SPInsight.Core.Common.Product.EvalType == EvalTypeEnum.NFRLicense)
                    {
                        if (!licEval.IsEvalPeriodExpired)
                        {
                            licensed = true;
                        }
                    }
                    else
                    {
                        licensed = true;
                    }
                    Pelvera.SPInsight.Core.Common.Product.LicenseType = licEval.LicenseType;
                    Pelvera.SPInsight.Core.Common.Product.LicenseDescription = licEval.LicenseDescription;
                    Pelvera.SPInsight.Core.Common.Product.LicenseDisplayName = licEval.LicenseDisplayName;
                    Pelvera.SPInsight.Core.Common.Product.CustomerName = licEval.CustomerName;
                    Pelvera.SPInsight.Core.Common.Product.LicenseEdition = licEval.LicenseEdition;
                    Pelvera.SPInsight.Core.Common.Product.LicenseType = licEval.LicenseType;

                    // GetTotalPeriod and GetNthDay are read again for each text. For example, a
                    // 30-day period on day 5 gives "This is a 30-day evaluation version of ..."
                    // and "You are on day '5' of your '30' day evaluation period."
                    Pelvera.SPInsight.Core.Common.Product.EvalTotalPeriod = licEval.GetTotalPeriod().ToString();
                    Pelvera.SPInsight.Core.Common.Product.EvalNthDay = licEval.GetNthDay().ToString();
                    Pelvera.SPInsight.Core.Common.Product.EvalMessage = "This is a " + licEval.GetTotalPeriod().ToString() + "-day evaluation version of " + Pelvera.SPInsight.Core.Common.Product.FullName + ".";
                    Pelvera.SPInsight.Core.Common.Product.EvalDayOnMessage = "You are on day '" + licEval.GetNthDay().ToString() + "' of your '" + licEval.GetTotalPeriod().ToString() + "' day evaluation period.";
                    Pelvera.SPInsight.Core.Common.Product.ValidFromDate = licEval.ValidFromDate;
                    // The display labels fall back to Valid From and Valid Until when the
                    // component returns null or empty. The dates are copied as they are.
                    Pelvera.SPInsight.Core.Common.Product.ValidFromDisplayName = string.IsNullOrEmpty(licEval.ValidFromDisplayName) ? "Valid From" : licEval.ValidFromDisplayName;
                    Pelvera.SPInsight.Core.Common.Product.ValidUntilDate = licEval.ValidUntilDate;
                    Pelvera.SPInsight.Core.Common.Product.ValidUntilDisplayName = string.IsNullOrEmpty(licEval.ValidUntilDisplayName) ? "Valid Until" : licEval.ValidUntilDisplayName;

                    licEval = null;
                }
                else
                {
                    MessageBox.Show("Unable to create evaluation component", Pelvera.SPInsight.Core.Common.Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
            }
            catch (Exception eval_ex)
            {
                // The error is shown in a stop message, and the method returns whatever licensed
                // held at that point: false if the throw came before the decision, possibly true
                // if it came while copying the display fields afterwards.
                MessageBox.Show("Unable to create evaluation component - " + eval_ex.Message, Pelvera.SPInsight.Core.Common.Product.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            return licensed;
        }

        /// <summary>
        /// Runs as the component's folder-change callback. It makes sure
        /// TaskManagerBase.CommonUserDataPath exists and makes it the working directory. Data is
        /// migrated only when the old path ends in a fixed folder name, compared
        /// case-insensitively. The error log is then pointed at TaskManagerBase.LogFolderPath in
        /// every non-failing case. Any exception shows a warning and is logged.
        /// </summary>
        public static void OnAppDataFolderChange(string oldAppDataPath, string newAppDataPath)
        {
            try
            {
                if (!Directory.Exists(Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath))
                {
                    Directory.CreateDirectory(Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath);
                }

                Environment.CurrentDirectory = Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath;

                // An old path with any other ending skips migration entirely, but the log path
                // change below still happens.
                if (oldAppDataPath.EndsWith(@"\Dockit SharePoint Manager", StringComparison.InvariantCultureIgnoreCase))
                {
                    // When the job process is found, the user is asked before anything changes,
                    // and on Yes files are only copied, never moved.
                    if (EnsureApplicationInstanceRunning())
                    {
                        // application is running currently
                        if (MessageBox.Show("Dockit SharePoint Manager Task is currently running. You may not be able to copy all the data to the new location. Do you wish to proceed?\n \n Note: You can manually copy all application settings and data later from the old folder location to the new folder location.", Product.ApplicationName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                        {
                            // The new path is saved to configuration before copying, so the
                            // setting changes even if some files fail to copy. The copy
                            // destination is then read through TaskManagerBase.CommonUserDataPath.
                            ConfigurationManager.ProductConfig.CommonUserDataPath = newAppDataPath;
                            ConfigurationManager.Serialize();

                            EvalChecker.oldAppDataPath = new DirectoryInfo(oldAppDataPath).FullName;
                            CopyDirectoryRecursively(new DirectoryInfo(oldAppDataPath), new DirectoryInfo(Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath));
                        }
                    }
                    else
                    {
                        // application is not running currently
                        SettingsCopierConfirmationDialog copierDialog = new SettingsCopierConfirmationDialog();
                        // Each of the three buttons closes with OK, so any button choice saves the
                        // new path. Closing the window any other way returns Cancel and leaves the
                        // configuration untouched. Files are moved only when Move was chosen and
                        // copied otherwise.
                        if (copierDialog.ShowDialog() == DialogResult.OK)
                        {
                            ConfigurationManager.ProductConfig.CommonUserDataPath = newAppDataPath;
                            ConfigurationManager.Serialize();
                            CopyDirectoryRecursively(new DirectoryInfo(oldAppDataPath), new DirectoryInfo(Pelvera.SPInsight.Core.TaskManagerBase.CommonUserDataPath), copierDialog.SettingsCopierConfirmationDialogResult == SettingsCopierConfirmationType.MoveSettings);
                        }
                    }
                }

                // Reached whether or not migration happened, so the log follows the current
                // LogFolderPath each time the folder changes.
                ChangeProductErrorLogPath(Pelvera.SPInsight.Core.TaskManagerBase.LogFolderPath);
            }
            catch (Exception ex)
            {
                MessageBox.Show("The following error has occurred on changing Application Data Folder: " + ex.Message, Product.ShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "OnAppDataFolderChange", ex.Message);
            }
        }

        /// <summary>
        /// Moves or copies the files of oldDirectory into newDirectory, then recurses into each
        /// subdirectory, creating it under the destination. In move mode it also deletes each
        /// source folder once that folder is empty. Each per-file or per-folder failure is logged
        /// and skipped so the rest continues. A failure outside those handlers, such as listing the
        /// source, shows a warning and stops this level.
        /// </summary>
        private static void CopyDirectoryRecursively(DirectoryInfo oldDirectory, DirectoryInfo newDirectory, bool bMove = false)
        {
            try
            {
                if (bMove)
                {
                    foreach (FileInfo fileInfo in oldDirectory.GetFiles())
                    {
                        try
                        {
                            // MoveTo and CopyTo with a single argument do not overwrite, so a file
                            // already present at the destination throws and is logged, leaving the
                            // source file where it was.
                            fileInfo.MoveTo(Path.Combine(newDirectory.FullName, fileInfo.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "MoveFiles", fileInfo.FullName, newDirectory.FullName, ex.Message);
                        }
                    }
                }
                else
                {
                    foreach (FileInfo fileInfo in oldDirectory.GetFiles())
                    {
                        try
                        {
                            fileInfo.CopyTo(Path.Combine(newDirectory.FullName, fileInfo.Name));
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "CopyFiles", fileInfo.FullName, newDirectory.FullName, ex.Message);
                        }
                    }
                }

                foreach (DirectoryInfo directoryInfo in oldDirectory.GetDirectories())
                {
                    try
                    {
                        // CreateSubdirectory returns the folder if it already exists, so a
                        // repeated run merges into the same tree. The same bMove flag is passed
                        // down.
                        CopyDirectoryRecursively(directoryInfo, newDirectory.CreateSubdirectory(directoryInfo.Name), bMove);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "Recursive", directoryInfo.FullName, newDirectory.FullName, ex.Message);
                    }
                }

                // Runs after the recursion, so child folders emptied by their own calls are
                // already gone. For example, if old holds a.txt and sub\b.txt, a.txt moves first,
                // then b.txt moves and sub is deleted, and finally old itself is deleted. Delete
                // here is non-recursive, so any file left by a failed move keeps the folder, and
                // that case is logged instead.
                if (bMove)
                {
                    try
                    {
                        string[] directories = Directory.GetDirectories(oldDirectory.FullName);
                        if (directories.Length == 0) // empty directory
                        {
                            string[] files = Directory.GetFiles(oldDirectory.FullName);
                            if (files.Length == 0) // empty directory
                            {
                                oldDirectory.Delete();
                            }
                            else
                            {
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", oldDirectory.FullName, "The directory still contains some files");
                            }
                        }
                        else
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", oldDirectory.FullName, "The directory still contains some sub-directories");
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", "Delete empty directory", oldDirectory.FullName, newDirectory.FullName, ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Unable to copy existing settings to the new location due to the following error\n\n" + ex.Message, Pelvera.SPInsight.Core.Common.Product.ShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "CopyDirectoryRecursively", oldDirectory.FullName, newDirectory.FullName, ex.Message);
            }
        }

        /// <summary>
        /// Returns true when at least one process with the fixed job name exists, and also when the
        /// query fails for any reason. In either case OnAppDataFolderChange takes the
        /// confirm-then-copy path.
        /// </summary>
        public static bool EnsureApplicationInstanceRunning()
        {
            bool isRunning = false;
            Process[] processByName = null;

            try
            {
                processByName = Process.GetProcessesByName(@"DockitSPMgrJob");
                if (processByName != null && processByName.Length > 0)
                {
                    isRunning = true;
                }
            }
            catch (InvalidOperationException ex)
            {
                isRunning = true;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "EnsureApplicationInstanceRunning", ex.Message);
            }
            catch (Exception ex)
            {
                isRunning = true;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "EnsureApplicationInstanceRunning", ex.Message);
            }

            return isRunning;
        }

        /// <summary>
        /// Points the active error log writer at the new folder and turns on EnableSignaling. A
        /// failure is logged through the same writer and shown as a stop message.
        /// </summary>
        private static void ChangeProductErrorLogPath(string newLogFolderPath)
        {
            try
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.ErrorLogPath = newLogFolderPath;
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.EnableSignaling = true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EvalChecker", "ChangeProductErrorLogPath", ex.Message);
                MessageBox.Show("Unable to change error log path - " + ex.Message, "Eval Checker", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }
    }
}
