// Stands in for the maker's licence component VssLic.Vss_LicEvaluation (evaluation, registration and
// licence details of the product). The stand-in always refuses: there is no licence, the
// evaluation has expired, registration and activation never succeed, and no dialog is shown.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace VssLic
{
    public partial class Vss_LicEvaluation
    {
        /// <summary>Result of an evaluation or registration; the stand-in only ever answers Expired.</summary>
        public enum CReturn
        {
            Expired = 0
        }

        public delegate void AppDataFolderChangeCallback(string oldAppDataPath, string newAppDataPath);

        public delegate void LicenseActivatedCallback(CReturn ret, bool bLicenseActivated);

        private const string NotLicensed = "Not Licensed";

        public string ProductLongName { get; set; }

        public string ProductShortName { get; set; }

        public string ProductVersion { get; set; }

        public string ModuleName { get; set; }

        public string ProductLogFilePath { get; set; }

        public string AppPath { get; private set; }

        public string CopyrightString { get; private set; }

        public string ProductTitle { get; private set; }

        public bool IsEvalPeriodStarted
        {
            get { return false; }
        }

        public bool IsEvalPeriodExpired
        {
            get { return true; }
        }

        /// <summary>Limits granted by the licence: none.</summary>
        public Dictionary<string, string> LicenseLimit
        {
            get { return new Dictionary<string, string>(); }
        }

        public string LicenseType
        {
            get { return NotLicensed; }
        }

        public string LicenseDescription
        {
            get { return "No valid licence was found for this product."; }
        }

        public string LicenseDisplayName
        {
            get { return NotLicensed; }
        }

        public string CustomerName
        {
            get { return string.Empty; }
        }

        public string LicenseEdition
        {
            get { return string.Empty; }
        }

        public string ValidFromDate
        {
            get { return string.Empty; }
        }

        public string ValidFromDisplayName
        {
            get { return string.Empty; }
        }

        public string ValidUntilDate
        {
            get { return string.Empty; }
        }

        public string ValidUntilDisplayName
        {
            get { return string.Empty; }
        }

        public void SetAppPath(string appPath)
        {
            AppPath = appPath;
        }

        public void SetCopyrightString(string copyright)
        {
            CopyrightString = copyright;
        }

        public void SetProductTitle(string productTitle, ref bool isCanceled)
        {
            ProductTitle = productTitle;
            isCanceled = false;
        }

        /// <summary>Registration never succeeds.</summary>
        public CReturn RegisterProduct()
        {
            return CReturn.Expired;
        }

        /// <summary>The product is never licensed and its evaluation has expired.</summary>
        public CReturn Evaluation(string productShortName, string productVersion, short silent)
        {
            return CReturn.Expired;
        }

        public int GetTotalPeriod()
        {
            return 0;
        }

        public int GetNthDay()
        {
            return 0;
        }

        /// <summary>Shows nothing and activates nothing: the callbacks are never called.</summary>
        public void ShowAboutDialog(IWin32Window owner, bool loadStartUp, Bitmap productLogo, string programFilesPath, string commonAppDataPath, string commonUserDataPath, string productName, bool showStartUpControls, AppDataFolderChangeCallback appDataFolderChangeCallback, LicenseActivatedCallback licenseActivatedCallback, object reserved)
        {
        }
    }
}
