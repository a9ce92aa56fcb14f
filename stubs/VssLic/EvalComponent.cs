// Stands in for the maker's licence component EvalComponent (the older interface of the same
// licence check, used by the agent service). The stand-in always refuses: no licence, the
// evaluation has expired, registration never succeeds, and no dialog is shown.
using System.Drawing;
using System.Windows.Forms;

public partial class EvalComponent
{
    /// <summary>Kind of licence found; the stand-in only ever answers Expired.</summary>
    public enum LicenseEventType
    {
        Expired = 0
    }

    public delegate void AppDataFolderChangeCallback(string oldAppDataPath, string newAppDataPath);

    public delegate void LicenseActivatedCallback(LicenseEventType type, bool periodExpired);

    private const string NotLicensed = "Not Licensed";

    public string ConfigurationPath { get; private set; }

    public string ProductName { get; private set; }

    public string ProductShortName { get; private set; }

    public string ProductVersion { get; private set; }

    public string Commentary { get; private set; }

    public string ApplicationName { get; private set; }

    public void InitControlConfiguration(string configurationPath)
    {
        ConfigurationPath = configurationPath;
    }

    public void SetProductName(string productName)
    {
        ProductName = productName;
    }

    public void SetProductShortName(string productShortName)
    {
        ProductShortName = productShortName;
    }

    public void SetProductVersion(string productVersion)
    {
        ProductVersion = productVersion;
    }

    public void SetCommentary(string commentary)
    {
        Commentary += commentary;
    }

    public void SetApplicationName(string applicationName, ref bool isCanceled)
    {
        ApplicationName = applicationName;
        isCanceled = false;
    }

    /// <summary>Registration never succeeds.</summary>
    public LicenseEventType RegisterProduct()
    {
        return LicenseEventType.Expired;
    }

    /// <summary>The product is never licensed and its evaluation has expired.</summary>
    public LicenseEventType IsProductTrial(string productShortName, string productVersion, int silent)
    {
        return LicenseEventType.Expired;
    }

    public bool IsEvalPeriodOn(string productShortName)
    {
        return false;
    }

    public bool IsEvalPeriodStarted()
    {
        return false;
    }

    public bool IsEvalPeriodExpired()
    {
        return true;
    }

    public string GetLicenseType()
    {
        return NotLicensed;
    }

    public string GetLicenseDescription()
    {
        return "No valid licence was found for this product.";
    }

    public string GetLicenseDisplayName()
    {
        return NotLicensed;
    }

    public string GetCustomerName()
    {
        return string.Empty;
    }

    public string GetLicenseEdition()
    {
        return string.Empty;
    }

    public int GetEvalPeriod()
    {
        return 0;
    }

    public int GetEvalNthDay()
    {
        return 0;
    }

    public string ValidFromDate()
    {
        return string.Empty;
    }

    public string ValidFromDisplayName()
    {
        return string.Empty;
    }

    public string ValidUntilDate()
    {
        return string.Empty;
    }

    public string ValidUntilDisplayName()
    {
        return string.Empty;
    }

    /// <summary>Shows nothing and activates nothing: the callbacks are never called.</summary>
    public void DisplayDialog(IWin32Window owner, bool loadStartUp, Bitmap productLogo, string programFilesPath, string commonAppDataPath, string commonUserDataPath, string productName, bool showStartUpControls, AppDataFolderChangeCallback appDataFolderChangeCallback, LicenseActivatedCallback licenseActivatedCallback, object reserved)
    {
    }
}
