/*
 * A WPF dialog that shows the name and mail address of each directory search result in a list, so
 * the user can pick one recipient for the SendMail object passed in. Loading the window builds and
 * binds the list. OK copies the selected entry's name and address into that SendMail and closes.
 * Cancel closes and blanks both values. Each handler catches any exception and writes its message
 * to the error log.
 */
using System.Collections.Generic;
using System.DirectoryServices;
using System.Windows;
using System.Windows.Input;

namespace Pelvera.SPInsight.Pages
{
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Interaction logic for CheckNames.xaml
    /// </summary>
    public partial class CheckNames : Window
    {
        /// <summary>
        /// Enumerated only when the window loads, not in the constructor.
        /// </summary>
        SearchResultCollection nameColl;
        internal SendMail sendMail;
        /// <summary>
        /// Starts as an empty entry and is replaced by whichever list item is selected on
        /// double-click or OK.
        /// </summary>
        internal CheckName checkName = new CheckName();
        public CheckNames(SearchResultCollection nameColl, SendMail sendMail)
        {
            InitializeComponent();
            this.sendMail = sendMail;
            this.nameColl = nameColl;
        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                List<CheckName> chkNames = new List<CheckName>();
                CheckName chkName;
                foreach (SearchResult rs in nameColl)
                {
                    chkName = new CheckName();
                    // A result lacking a cn or mail value is skipped, so the others still bind.
                    if (!rs.Properties.Contains("cn") || rs.Properties["cn"].Count == 0 ||
                        !rs.Properties.Contains("mail") || rs.Properties["mail"].Count == 0)
                    {
                        continue;
                    }
                    // Only the first value of each attribute is used.
                    chkName.DisplayName = rs.Properties["cn"][0].ToString();
                    chkName.mailId = rs.Properties["mail"][0].ToString();
                    chkNames.Add(chkName);
                }
                // Here CheckName is the list control, not the entry class; the list uses the
                // entries as its items source.
                this.CheckName.ItemsSource = chkNames;
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckNames", "Window_Loaded", ex.Message);
            }
           
        }

        private void CheckName_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Double-click only records the selection; it neither closes the window nor
                // updates sendMail.
                checkName = (CheckName)CheckName.SelectedItem;
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckNames", "CheckName_MouseDoubleClick", ex.Message);
            }
          
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                this.Close();
                sendMail.CurrentName = "";
                sendMail.CurrentEmailId = "";
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckNames", "Cancel_Click", ex.Message);
            }
           
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // With no selection, checkName becomes null and the next line throws, so the
                // exception is logged and the window stays open.
                checkName = (CheckName)CheckName.SelectedItem;
                sendMail.CurrentName = checkName.DisplayName;
                sendMail.CurrentEmailId = checkName.mailId;
                this.Close();
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("CheckNames", "OK_Click", ex.Message);
            }
           
        }

    }
    /// <summary>
    /// Holds one bound row: the cn value as DisplayName and the mail value as mailId.
    /// </summary>
    class CheckName
    {
        public string DisplayName { get; set; }
        public string mailId { get; set; }

    }
}
