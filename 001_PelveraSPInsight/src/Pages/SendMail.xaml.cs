/*
 * Dialog that gathers From, To, subject and SMTP server values and passes them to EmailFile, which
 * exports either a report view or a stored tree-node selection. Each constructor stores a
 * different context, and two of them prefill From and SMTP from ExportSettings. To entries that
 * are not full addresses are looked up in the directory: GetDisplayNames splits the box on ';',
 * ShowCheckNameDialog calls searchNames, and searchNames escapes the input, finds the default
 * naming context through rootDSE and searches for cn and mail. Resolved display names are written
 * into the To box text and their addresses are collected in its Tag, which btnSend_Click reads
 * when the text holds no address.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using System.IO;
using System.Net.Mail;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Exporting;
using Win32 = Microsoft.Win32;
using System.Text.RegularExpressions;
using System.DirectoryServices;
using Pelvera.SPInsight.UserControls;
using ExportSettings = Pelvera.SPInsight.Core.Models.ExportSettings;
using EmailFile = Pelvera.SPInsight.Core.EmailFile;


namespace Pelvera.SPInsight.Pages
{
    public partial class SendMail : Window
    {
        #region Constructor

        /// <summary>
        /// Job identifier passed to ExporttoLocal; it stays 0 unless the report-view constructor
        /// sets it.
        /// </summary>
        private int _jobId = 0;
        private string _fileNames = string.Empty;
        /// <summary>
        /// Report text, used as the e-mail report name, as the last task-name fallback and as the
        /// first argument to ExporttoLocal; it stays empty for the other constructors.
        /// </summary>
        private string _reportProperties = "";
        /// <summary>
        /// Set only by the report-view constructor; btnSend_Click reads it for the task name and,
        /// on the non-Generate path, for VmrlSelection.
        /// </summary>
        private ViewResult _viewResult;
        internal string taskName = "";
        internal ReportOptions _reportoptions;
        /// <summary>
        /// btnSend_Click uses this to choose between the live-compare export (Generate) and
        /// ExporttoLocal; only the tree-node constructor sets it.
        /// </summary>
        ExportType ExportType;
        /// <summary>
        /// Tree nodes sent with TreeNodeType to ExporttoLocalForLiveCompare when ExportType is
        /// Generate.
        /// </summary>
        List<SPTreeNodeInformation> LevelLists = null;
        SPTreeNodeType TreeNodeType;
        internal SnapShotTaskSettings _snapShotTaskSettings;

        /// <summary>
        /// Result of resolving one To entry, written by GetDisplayNames or ShowCheckNameDialog and
        /// read back by GetDisplayNames; both values are reset before each entry.
        /// </summary>
        internal string CurrentName { get; set; }
        internal string CurrentEmailId { get; set; }
        /// <summary>
        /// Exposes the VPNid box, which the report-view constructor fills with the report text and
        /// btnSend_Click passes to the export before txtMailSubject.
        /// </summary>
        internal TextBox subjectTextBox { get { return VPNid; } }

        /// <summary>
        /// Constructor for a report view; defaults are loaded after InitializeComponent because
        /// LoadDefaultValuesFromXml writes into the boxes it creates.
        /// </summary>
        public SendMail(string reportProperties, int jobId, ViewResult viewResult)
        {
            InitializeComponent();
            _viewResult = viewResult;
            VPNid.Text =  reportProperties;
            _reportProperties = reportProperties;
            _jobId = jobId;
            this.LoadDefaultValuesFromXml();
        }

        /// <summary>
        /// Stores only the options; no From or SMTP defaults are loaded here.
        /// </summary>
        public SendMail(ReportOptions reportOptions)
        {
            InitializeComponent();
            _reportoptions = reportOptions;
        }


        /// <summary>
        /// Stores only the snapshot settings; no From or SMTP defaults are loaded here.
        /// </summary>
        public SendMail(SnapShotTaskSettings snapShotTaskSettings)
        {
            InitializeComponent();
            _snapShotTaskSettings = snapShotTaskSettings;
        }

        /// <summary>
        /// Constructor for a tree-node selection; it sets ExportType so btnSend_Click can take the
        /// live-compare path, and it prefills the defaults.
        /// </summary>
        public SendMail(List<SPTreeNodeInformation> informations, SPTreeNodeType nodeType,ExportType exportType)
        {
            InitializeComponent();
            ExportType = exportType;
            LevelLists = informations;
            TreeNodeType = nodeType;
            this.LoadDefaultValuesFromXml();

        }

        /// <summary>
        /// Leaves both boxes untouched when GetLoadDefaultValues returns false; a null or empty
        /// From address becomes an empty box. Exceptions are only logged.
        /// </summary>
        public void LoadDefaultValuesFromXml()
        {
            try
            {
                string smtp = "", from = "";
                if (GetLoadDefaultValues(ref from, ref smtp))
                { 
                     if (!string.IsNullOrEmpty(from))
                     {
                         FromTB.Text = from;
                     }
                     else
                     {
                         FromTB.Text = "";
                     }
                     SmtpServerTB.Text = smtp;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "LoadDefaultValuesFromXml", ex.Message);
            }
        }

        /// <summary>
        /// Copies the e-mail server and address from ExportSettings.CreateInstance(false) into the
        /// ref arguments. Returns false when no instance is returned or anything throws.
        /// </summary>
        private bool GetLoadDefaultValues(ref string sFrom, ref string sSMTP)
        {
            bool bRet = false;

            try
            {
                string sconfigFilePath = TaskManagerBase.ConfigFolderPath;
                ExportSettings objExportSettings = ExportSettings.CreateInstance(false);
                if (objExportSettings != null)
                {
                    sSMTP = objExportSettings.exportSettings.EmailServer;
                    sFrom =   objExportSettings.exportSettings.EmailAddress;                        
                    bRet = true;
                }               
            }
            catch (Exception ex)
            {
                bRet = false;
            }
            return bRet;

        }


        #endregion

        #region Events

        /// <summary>
        /// Runs the validation and the recipient checks, then calls the export that matches
        /// ExportType and closes the dialog. Any failed check shows lblError and returns with the
        /// dialog still open. Exceptions are logged and the cursor is reset.
        /// </summary>
        private void btnSend_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                lblError.Visibility = Visibility.Hidden;
                
                // validate only checks that SMTP, From and To are not empty; the address format is
                // checked below.
                bool bRet = validate();
                if (bRet)
                {
                    bool isPasswordStore = chkStorePassword.IsChecked.Value;
   
                    bool retValue = false;
                    
                    #region Email Options

                    EmailFile email = new EmailFile();
                    email._reportName = _reportProperties;
                    // Task name falls back in order: virtual report task, side-panel selection,
                    // _TaskName, taskName, then the report properties text.
                    if (_viewResult != null && _viewResult.virtualReportModel != null && _viewResult.virtualReportModel.TaskName != null && _viewResult.virtualReportModel.TaskName != "")
                        email._taskName = _viewResult.virtualReportModel.TaskName;
                    else if (_viewResult != null && _viewResult.SelectedReport != null && _viewResult.SelectedReport.sidepanel.selectedItem != null)
                        email._taskName = _viewResult.SelectedReport.sidepanel.selectedItem.TaskName;
                    else if (_viewResult != null && _viewResult._TaskName != "")
                        email._taskName = _viewResult._TaskName;
                    else if (taskName != "")
                        email._taskName = taskName;
                    else
                        email._taskName = _reportProperties;

                    //-- Get To address

                    string sTO = string.Empty;
                    // Always false at this point; it is passed unchanged to ExporttoLocal.
                    bool bIsUserTypedName = false;

                    if ((ToTB.Text.Contains('@') && ToTB.Text.Contains('.')))
                    {
                        sTO =  ToTB.Text.Trim();

                    }
                    else if (ToTB.Tag != null)
                    {  
                        sTO = ToTB.Tag.ToString();
                        Regex obj = new Regex(@"\s*\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\s*");
                        bool b = obj.IsMatch(sTO);
                        if (!b)
                        {
                            lblError.Visibility = Visibility.Visible;
                            lblError.Text = "To address must be a valid e-mail address.";
                            return;
                        }
                    }
                    else
                    {
                        // The text is not an address and Tag is empty, which happens when names
                        // were typed but never resolved.
                        lblError.Visibility = Visibility.Visible;
                        lblError.Text = "To address must be a valid e-mail address.";
                        return;
                    }

                    var window = Application.Current.MainWindow;

                    // Generate sends the stored tree nodes. Every other export type sends the
                    // report identified by _reportProperties and _jobId, together with the view's
                    // VmrlSelection.
                    if (ExportType == Pelvera.SPInsight.Core.Exporting.ExportType.Generate)
                    {

                         retValue = email.ExporttoLocalForLiveCompare(LevelLists, TreeNodeType, FromTB.Text.Trim(), sTO, VPNid.Text.Trim(), txtMailSubject.Text.Trim(), SmtpServerTB.Text.Trim(), isPasswordStore);
                    }
                    else
                    {
                        retValue = email.ExporttoLocal(_reportProperties, _jobId, FromTB.Text.Trim(), sTO, VPNid.Text.Trim(), txtMailSubject.Text.Trim(), SmtpServerTB.Text.Trim(), isPasswordStore, bIsUserTypedName, _viewResult.VmrlSelection, _viewResult);
                    }


                    // Clears any cursor override before the dialog closes.
                    Mouse.OverrideCursor = Cursors.Arrow;
                    if (retValue)
                    {
                         this.Close();
                 
                    }
                         this.Close();

                    #endregion    
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "btnSend_Click()", ex.Message);
                Mouse.OverrideCursor = Cursors.Arrow;
            }
        }

        /// <summary>
        /// Reports only the first empty field, checking SMTP, then From, then To. Returns true when
        /// all three are filled, and also when an exception was logged.
        /// </summary>
        private bool validate()
        {
            bool errorFlag = true;
            try
            {
                if (SmtpServerTB.Text.Trim() == "")
                {
                    lblError.Visibility = Visibility.Visible;
                    lblError.Text = "Please specify SMTP Server name under default settings.";
                    errorFlag = false;
                }
                else if (FromTB.Text.Trim() == "")
                {
                    lblError.Visibility = Visibility.Visible;
                    lblError.Text = "From address must be a valid e-mail address.";
                    errorFlag = false;
                }
                else if (ToTB.Text.Trim() == "")
                {
                    lblError.Visibility = Visibility.Visible;
                    lblError.Text = "To address must be a valid e-mail address.";
                    errorFlag = false;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "validate()", ex.Message);
            }
            return errorFlag;
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
        }

        private void VPnBtn_Click(object sender, RoutedEventArgs e)
        {
        }

        private void btnCc_Click(object sender, RoutedEventArgs e)
        {
            // Runs name resolution on the To box.
            GetDisplayNames(ref ToTB);
        }

        public void GetDisplayNames(ref TextBox AddressTextBox)
        {

            lblError.Visibility = Visibility.Hidden;
            string[] namelist = null;
            int i = 0; string DisPlayTextNameEx = string.Empty;
            bool Is_Create_Dialog = false;
            int int_Start = 0;


            try
            {

                if ((string.IsNullOrEmpty(AddressTextBox.Text.Trim()) == false))
                {
                    string str_ToNames = AddressTextBox.Text.Trim();
                    // A trailing ';' produces an empty last entry; it fails IsValidMailAddress and
                    // ShowCheckNameDialog returns at once, so the entry is skipped.
                    namelist = str_ToNames.Split(';');
                    int_Start = 0;
                    for (i = 0; i <= namelist.Length - 1; i++)
                    {
                        if ((string.IsNullOrEmpty(namelist[i]) == false) && IsValidMailAddress(namelist[i]) == false)
                        {
                            // Highlights each entry that is not a full address. The search starts
                            // after the previous highlight so that a repeated entry selects its
                            // next occurrence, and only the last highlight remains.
                            AddressTextBox.Select(AddressTextBox.Text.IndexOf(namelist[i], int_Start), namelist[i].Length);
                            int_Start = AddressTextBox.SelectionStart + AddressTextBox.SelectionLength;
                        }

                    }
                    int_Start = 0;
                    for (i = 0; i <= namelist.Length - 1; i++)
                    {
                        // The per-entry results are cleared so that an earlier entry's lookup is
                        // not reused.
                        DisPlayTextNameEx = string.Empty;
                        Is_Create_Dialog = false;
                        CurrentName = null;
                        CurrentEmailId = null;
                        if (IsValidMailAddress(namelist[i]) == false)
                        {
                            ShowCheckNameDialog(namelist[i].Trim(), ref DisPlayTextNameEx, ref Is_Create_Dialog);
                        }
                        else
                        {
                            // A full address is kept as both the display name and the address.
                            CurrentName = namelist[i];
                            CurrentEmailId  = namelist[i];
                        }
                        // Is_Create_Dialog is reset for each name, so only a name with no match
                        // takes this branch.
                        if (Is_Create_Dialog)
                        {
                            // The first resolved entry replaces the whole text, so a later
                            // unmatched name may no longer be in it; the name is then appended
                            // with ';', and only in that case is 'User not found' shown.
                            if (!AddressTextBox.Text.Contains(namelist[i]))
                            {
                                AddressTextBox.Text = AddressTextBox.Text + namelist[i] + ";";

                                lblError.Visibility = Visibility.Visible;
                                lblError.Text = "User not found";

                            }
                        }
                        else if (string.IsNullOrEmpty(CurrentName) == false)
                        {
                            System.Drawing.Font efont = new System.Drawing.Font(System.Windows.Forms.Control.DefaultFont, System.Drawing.FontStyle.Underline);
                            int_Start = AddressTextBox.SelectionStart + DisPlayTextNameEx.Length;
                            // Entry 0 replaces the whole text and Tag. Each later entry is removed
                            // from the text and its display name is appended, so the display names
                            // keep the order of the entries.
                            if (i == 0)
                            {
                                AddressTextBox.Text = CurrentName + ";";
                            }
                            else
                            {
                                AddressTextBox.Text = AddressTextBox.Text.Replace(namelist[i], "");
                                AddressTextBox.Text = AddressTextBox.Text + CurrentName + ";";
                            }
                            if (i == 0)
                            {
                                // Tag keeps the addresses in the same order as the display names.
                                // btnSend_Click reads Tag only when the text lacks '@' or '.'.
                                AddressTextBox.Tag = CurrentEmailId + ";";
                            }
                            else
                            {
                                AddressTextBox.Tag = AddressTextBox.Tag + CurrentEmailId + ";";
                            }
                            // DisPlayTextNameEx stays empty on every path here, so this selects
                            // nothing at position 0; the caret is then moved to the end of the
                            // text.
                            AddressTextBox.SelectionStart = AddressTextBox.Text.IndexOf(DisPlayTextNameEx);
                            AddressTextBox.SelectionLength = DisPlayTextNameEx.Length;
                            AddressTextBox.Foreground = System.Windows.Media.Brushes.Black;

                            AddressTextBox.SelectionStart = (AddressTextBox.Text.Length);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "GetDisplayName", ex.Message);
            }
        }

        internal bool IsValidMailAddress(string NamestoCheck)
        {
            bool IsValidMail = false;
            bool returnValue = false;
            try
            {
                string strRegex = @"^(?(\"")(\"".+?\""@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$";
                try
                {

                    IsValidMail = Regex.IsMatch(NamestoCheck, strRegex);
                }
                catch (Exception ex)
                {

                    IsValidMail = false;
                }
            }
            finally
            {
                returnValue = IsValidMail;
            }

            return returnValue;
        }

        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left mouse button held down, which this event guarantees.
            DragMove();
        }

        private void Image_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void HelpButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var window = Application.Current.MainWindow;
                // The help file is looked for in the folder of the running executable; nothing
                // happens when it is absent.
                string helpFilePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager.chm");
                if (File.Exists(helpFilePath))
                {
                    System.Windows.Forms.Help.ShowHelp(null, helpFilePath, "/configuration/e-mail-data.htm");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SendMail", "HelpButton_Click", ex.Message);
            }
        }

        private void FromTB_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // A keystroke in any of the three input boxes hides the previous error.
            lblError.Visibility = Visibility.Hidden;
        }

        private void ToTB_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            lblError.Visibility = Visibility.Hidden;
        }

        private void VPNid_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            lblError.Visibility = Visibility.Hidden;
        }

        #endregion

        #region Check Names

        /// <summary>
        /// Returns true only when several matches led to the CheckNames picker. A single match sets
        /// CurrentName and CurrentEmailId directly but returns false, and no match sets
        /// ISDeleteThisList. GetDisplayNames ignores the return value and reads the properties and
        /// the flag.
        /// </summary>
        public bool ShowCheckNameDialog(string ToAddressName, ref string DisplayName, ref bool ISDeleteThisList)
        {

            bool returnValue = false;
            bool IsValidName = false;
            try
            {
                // An empty name returns at once and leaves both ref arguments as they were.
                if (string.IsNullOrEmpty(ToAddressName))
                {
                    return returnValue;
                }
                SearchResultCollection objSearchResultCollection = null;
                if (searchNames(ref objSearchResultCollection, ToAddressName))
                {
                    if (objSearchResultCollection.Count > 1)
                    {

                        // The modal picker gets the search results and this window; the entry
                        // chosen in it, exposed as checkName, becomes the current name and
                        // address.
                        CheckNames cn = new CheckNames(objSearchResultCollection, this);
                        cn.ShowDialog();

                        this.CurrentName = cn.checkName.DisplayName;
                        this.CurrentEmailId = cn.checkName.mailId;
                        IsValidName = true;
                    }
                    else if (objSearchResultCollection.Count == 1)
                    {
                        foreach (SearchResult obj in objSearchResultCollection)
                        {
                            // Takes the first value of mail and cn; an entry without mail throws
                            // here and is only logged, leaving CurrentName unset so the name stays
                            // unresolved.
                            this.CurrentEmailId = obj.Properties["mail"][0].ToString();
                            this.CurrentName = obj.Properties["cn"][0].ToString();
                            break;
                        }
                    }
                    else
                    {
                        // Zero matches; GetDisplayNames reports this as 'User not found'.
                        ISDeleteThisList = true;
                    }
                }
                else
                {
                    // The search failed, so no flag is set and GetDisplayNames leaves the entry as
                    // typed and shows no error.
                    DisplayName = string.Empty;
                }


            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "ShowCheckNameDialog", ex.Message);
            }
            finally
            {
                returnValue = IsValidName;
            }

            return returnValue;
        }
        /// <summary>
        /// Returns true only when the searcher was set up and FindAll ran, and hands the results to
        /// the caller. Failures are logged and return false.
        /// </summary>
        private bool searchNames(ref SearchResultCollection searcchResult, string toSearch)
        {
            bool returnValue = false;

            string DefalutNamingContext = string.Empty;
            bool IsValidName = false;
            DirectoryEntry objDirectoryEntry = null;
            DirectorySearcher objDirectorySearcher = null;
            try
            {
                // The input is escaped before it goes into the filter, so '*', '(', ')' and '\'
                // are matched literally; the trailing '*' added afterwards makes the search a
                // prefix match.
                string escapedSearch = EscapeLdapFilterValue(toSearch);
                // Matches three kinds of entry: users with the mailbox attribute homeMDB or
                // msExchHomeServerName, users with a mailnickname but neither attribute, and
                // groups with a mailnickname. Each must also have a cn or mail that starts with
                // the input; for 'ann' that is (cn=ann*) or (mail=ann*).
                string strFilter = "(&" +
    "(|" +
       "(&" +
           "(objectCategory=person)(objectClass=user)" +
          "(|" +
              "(homeMDB=*)(msExchHomeServerName=*)" +
          ")" +
        ")" +  "(&" +
          "(mailnickname=*)" +
          "(|" +
              "(&" +
                 "(objectCategory=person)(objectClass=user)" +
                 "(!(homeMDB=*))(!(msExchHomeServerName=*))" +
              ")" +
          ")" +
        ")" +
        "(&" +
          "(mailnickname=*)" +
          "(|" +
              "(&" +
                "(objectCategory=group)" +
                 "(!(homeMDB=*))(!(msExchHomeServerName=*))" +
              ")" +
          ")" +
       ")" +
    ")" +
  "(|" +
    "(cn=" + escapedSearch + "*)" +
     "(mail=" + escapedSearch + "*)" +
  ")" +
 ")";

                // An empty server name makes the rootDSE lookup use the domain of the current
                // logon.
                DefalutNamingContext = GetDefalutNamingContext("");

                // The user name is empty, so the entry binds with the current user's credentials.
                if (OpenDirectoryEntryObject(DefalutNamingContext, string.Empty, string.Empty, AuthenticationTypes.Secure, ref objDirectoryEntry))
                {
                    // Only cn and mail are loaded; these are the properties ShowCheckNameDialog
                    // reads.
                    if (OpenDirectorySearcher(objDirectoryEntry, SearchScope.Subtree, new string[] { "cn", "mail" }, strFilter, ref objDirectorySearcher))
                    {
                        searcchResult = objDirectorySearcher.FindAll();
                        IsValidName = true;
                    }
                    objDirectorySearcher.Dispose();
                }

                objDirectoryEntry.Close();

            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "searchNames", ex.Message);
                IsValidName = false;
            }
            finally
            {
                objDirectorySearcher = null;
                objDirectoryEntry = null;
                returnValue = IsValidName;
            }
            return returnValue;
        }

        /// <summary>
        /// Replaces the characters that are special in LDAP filter values with a backslash and two
        /// hex digits; 'a*(b)' becomes 'a\2a\28b\29'. A null value is returned unchanged.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            if (value == null)
            {
                return value;
            }
            StringBuilder escaped = new StringBuilder();
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': escaped.Append(@"\5c"); break;
                    case '*': escaped.Append(@"\2a"); break;
                    case '(': escaped.Append(@"\28"); break;
                    case ')': escaped.Append(@"\29"); break;
                    case '\0': escaped.Append(@"\00"); break;
                    default: escaped.Append(c); break;
                }
            }
            return escaped.ToString();
        }

        /// <summary>
        /// Configures the search but does not run it. A PageSize of 1000 turns on paged results, so
        /// FindAll can return more entries than a single server page allows.
        /// </summary>
        public bool OpenDirectorySearcher(DirectoryEntry objDirectoryEntry, SearchScope SearchScopeMode, string[] PropertiesToLoad, string FilterString, ref DirectorySearcher objDirectorySearcher)
        {
            try
            {
                objDirectorySearcher = new DirectorySearcher(objDirectoryEntry);
                objDirectorySearcher.SearchScope = SearchScopeMode;
                objDirectorySearcher.PropertiesToLoad.AddRange(PropertiesToLoad);

                objDirectorySearcher.PageSize = 1000;
                objDirectorySearcher.Filter = FilterString;
                return true;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "OpenDirectorySearcher()", ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Returns an LDAP path to the current domain's default naming context, bound as the
        /// current user.
        /// </summary>
        public string GetDefalutNamingContext(string ServerName)
        {
            //Get Default Naming Context with SELF Authority
            return GetDefalutNamingContextEX(ServerName, string.Empty, string.Empty);
        }

        private string GetDefalutNamingContextEX(string ServerName, string UserName, string Password)
        {
            string _DefalutNamingContext = null;
            string _DefalutNamingContextPath = string.Empty;
            string _DefaultNamingContext = string.Empty;
            DirectoryEntry objDomainObject = null;
            try
            {
                //Open Root DSE
                if (string.IsNullOrEmpty(ServerName))
                {
                    _DefalutNamingContextPath = "LDAP://rootDSE";
                }
                else
                {
                    _DefalutNamingContextPath = "LDAP://" + ServerName + "/rootDSE";
                }

                //Open Domain Object with SELF Authentication
                if (OpenDirectoryEntryObject(_DefalutNamingContextPath, UserName, Password, AuthenticationTypes.Secure, ref objDomainObject))
                {
                    // Indexing [0] throws when the property has no value; the catch logs this.
                    _DefaultNamingContext = objDomainObject.Properties["defaultNamingContext"][0].ToString();
                    if (string.IsNullOrEmpty(_DefaultNamingContext) == false)
                    {
                        if (string.IsNullOrEmpty(ServerName))
                        {
                            _DefalutNamingContextPath = "LDAP://" + _DefaultNamingContext;
                        }
                        else
                        {
                            _DefalutNamingContextPath = "LDAP://" + ServerName + "/" + _DefaultNamingContext;
                        }
                        objDomainObject.Close();
                        objDomainObject = null;
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "GetDefaultNamingContextEX", ex.Message);
            }
            finally
            {
                _DefalutNamingContext = _DefalutNamingContextPath;
            }
            return _DefalutNamingContext;
        }

        /// <summary>
        /// Only constructs the DirectoryEntry, and binding waits until the entry is first used, so
        /// a bad path or bad credentials show up later in the caller. Credentials and
        /// AuthenticationMode are used only when a user name is given.
        /// </summary>
        public bool OpenDirectoryEntryObject(string ADsPath, string strUserName, string strPassword, AuthenticationTypes AuthenticationMode, ref DirectoryEntry objDirectoryEntry)
        {
            try
            {
                if (!string.IsNullOrEmpty(ADsPath))
                {
                    if (string.IsNullOrEmpty(strUserName))
                    {
                        objDirectoryEntry = new DirectoryEntry(ADsPath);
                    }
                    else
                    {
                        objDirectoryEntry = new DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode);
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("sendmail", "OpenDirectoryEntryObject", ex.Message);
                return false;
            }
            return true;
        }

        #endregion
    }
}
