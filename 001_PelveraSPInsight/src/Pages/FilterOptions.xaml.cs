using Microsoft.SharePoint.Client;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Pelvera.SPInsight.Common;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;
using Pelvera.SPInsight.Core.Models.DataModels.MigrationPlanning;
using Pelvera.SPInsight.Core.Models.DataModels.PolicyReports;
using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Management;
using Control = System.Windows.Controls.Control;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for FilterOptions.xaml
    /// </summary>
    public partial class FilterOptions : System.Windows.Controls.Page
    {
        /// <summary>
        /// operator list is defined which will be used for applying the filter.
        /// </summary>
        public List<string> operatorList = new List<string>(){
            "is equal to",
            "is not equal to",
            "is greater than",
            "is less than",
            "is greater than or equal to",
            "is less than or equal to",
            "begins with",
            "contains"
        };

        /// <summary>
        /// object for combobox model is created.
        /// </summary>
        List<ComboboxModel> comboboxFilterList = new List<ComboboxModel>();



        /// <summary>
        /// LoadReportColumns clears this list each time it runs; the column choices offered to the
        /// user are collected in comboboxFilterList instead.
        /// </summary>
        public List<string> columnFields = new List<string>();

        /// <summary>
        /// column count for more field filter.
        /// </summary>
        public int columnCount = 0;
        /// <summary>
        /// object for viewresult is created.
        /// </summary>
        public ViewResult _viewResult;
        /// <summary>
        /// The dialog that hosts this page; OK, Cancel and Clear filter all close it, and OK and
        /// Cancel set its DialogResult to true first, so the caller sees true in both of those
        /// cases.
        /// </summary>
        private FilterWindow filterWindow;
        /// <summary>
        /// report name will get from manage grid.
        /// </summary>
        public string reportname;

        /// <summary>
        /// Initialization of filter component.
        /// </summary>
        public FilterOptions()
		{
			// Only the XAML parts are created here; _viewResult, filterWindow and reportname stay
			// null, and the handlers below read _viewResult and filterWindow, so filtering works
			// with an instance built by the two-argument constructor.
			this.InitializeComponent();
		}
        /// <summary>
        /// Initialization of filter component.
        /// </summary>
        public FilterOptions(ViewResult viewResult, FilterWindow window)
        {
            // The XAML parts must exist before Page_Loaded runs; the fields are set right after,
            // and Page_Loaded only fires once the page is shown, so it already sees _viewResult.
            this.InitializeComponent();
            // The ViewResult is the shared state holder: this page reads its table name and job id
            // and writes back the column lists, the filter query and the filter flags.
            _viewResult = viewResult;
            // Kept so the handlers can set DialogResult and close the hosting window once they are
            // done.
            filterWindow = window;
            if (viewResult != null)
            {
                // reportname is copied once and drives the switches in LoadReportColumns and
                // GetCollectionClass as well as the monthly-usage case in FilterOk_Click; with a
                // null viewResult it stays null and no case in those switches matches.
                reportname = viewResult.ReportName;
            }
        }
        /// <summary>
        /// Method to close the filter dialog on cancel button click.
        /// </summary>
        private void CancelButton_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Lets the result view open the filter dialog again; the same flag is set on a
            // successful OK and on Clear filter.
            _viewResult.canOpenFilter = true;
            // DialogResult is set to true even on cancel, so the caller cannot tell a cancel from
            // an applied filter by this value alone.
            filterWindow.DialogResult = true;
            // Closes the hosting window; the filter state on _viewResult is left as it was.
            filterWindow.Close();
        }
        /// <summary>
        /// Runs the chosen mode, then closes the window. All records reloads the unfiltered table.
        /// Filter runs four SQL steps on one connection: drop and recreate FilterTempTable, count
        /// the matches, then insert the matches. The grid is then reloaded from FilterTempTable.
        /// Being async void, the handler's exceptions, including those thrown after an await, are
        /// caught and logged by the try blocks inside it.
        /// </summary>
        private async void FilterOk_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            #region

            // The outer try covers the all-records branch and the closing steps; if LoadGridData
            // throws there, the error is only logged, the window stays open and canOpenFilter is
            // not reset.
            try
            {
                // IsChecked is a nullable bool, so the comparison with true treats null
                // (indeterminate) like false.
                if (AllRecordsRadioButton.IsChecked == true)
                {
                    // Reloads the grid from the report's own table, undoing any earlier filter
                    // that pointed it at FilterTempTable.
                    await _viewResult.LoadGridData(_viewResult.tableName);
                    _viewResult.resultViewGrid.Visibility = Visibility.Visible;
                    // An empty FilterQuery is the marker for "no filter"; Clear filter writes the
                    // same value.
                    _viewResult.FilterQuery = "";
                    // With no filter active there is nothing to clear, so the button is hidden
                    // until a filter succeeds.
                    ClearFilterButton.Visibility = Visibility.Hidden;
                    // Reset last so the page repopulates its combo boxes the next time it loads
                    // (see Page_Loaded).
                    _viewResult.IsFilterApplied = false;
                }
                else if (FilterRadioButton.IsChecked == true)
                {
                    // IsFilterApplied is set before any SQL runs and is reset if a later step
                    // fails.
                    _viewResult.IsFilterApplied = true;
                    // The connection string is read again on every click, so a changed database
                    // setting takes effect without reopening the page.
                    DBConnectionString dBConnectionString = new DBConnectionString();
                    // One connection object serves every step below; it is opened for the
                    // temp-table work, closed, and opened again for the count and the insert.
                    SqlConnection sqlConnection = new SqlConnection(dBConnectionString.GetConnectionString());
                    // A placeholder command; every use below replaces it with a new command bound
                    // to sqlConnection.
                    SqlCommand sqlCommand = new SqlCommand();
                    try
                    {
                        // If Open throws, control goes to the catch below, which logs the error,
                        // resets IsFilterApplied and returns without closing the window.
                        sqlConnection.Open();
                        // Failures while preparing FilterTempTable are logged and then ignored;
                        // the count and insert below still run, and if they fail as a result, the
                        // outer handler resets IsFilterApplied.
                        try
                        {
                            // FilterTempTable is shared by every report, so any copy left from an
                            // earlier filter, possibly with another report's columns, is dropped
                            // before being rebuilt.
                            if (CommonFunctions.DoesTableExistsInDatabase("FilterTempTable"))
                            {
                                // Drops the leftover table so the select-into below can create it
                                // again under the same name.
                                sqlCommand = new SqlCommand("drop table FilterTempTable", sqlConnection);
                                sqlCommand.ExecuteNonQuery();
                            }
                            // SELECT INTO with a condition that is false for every row (1 = 2)
                            // creates FilterTempTable with the column layout of the report table
                            // and no rows; the insert further down fills it.
                            sqlCommand = new SqlCommand("select * into FilterTempTable from " + _viewResult.tableName + " where 1=2", sqlConnection);
                            // Must finish before the insert below, which names FilterTempTable as
                            // its target.
                            sqlCommand.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            // Logged under this handler's name; the method keeps going with
                            // whatever state the table is in.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "FilterOk_Click", ex.Message);
                        }
                        // Closed here because GetCollectionClass and GetQueryForFilter only touch
                        // the UI and _viewResult; it is opened again just before the count runs.
                        sqlConnection.Close();
                        try
                        {
                            // Fills _viewResult.ColumnNames with the bracketed, comma-separated
                            // column list used by the insert below. The switch inside reads the
                            // reportname field, which holds the same value as the argument.
                            GetCollectionClass(reportname);
                        }
                        catch (Exception ex)
                        {
                            // A failure here leaves ColumnNames as it was, or half built, and the
                            // insert below then uses that value.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "FilterOk_Click", ex.Message);
                        }
                        // Returns a clause that starts with " where " and ends with a space, for
                        // example " where [Title] like 'abc%' ", or an empty string; the jobId
                        // condition is added after it in each statement below.
                        string query = GetQueryForFilter();
                        // For the joined reports the filter columns carry the prefix u., so the
                        // base table gets the alias u here even though the count runs against that
                        // table alone.
                        if (_viewResult.ReportName == "Disabled Users in AD" || _viewResult.ReportName == "Deleted Users in AD" || _viewResult.ReportName == "Limited Access Permissions" || _viewResult.ReportName == "Content Type Utilization" || _viewResult.ReportName == "Taxonomy Terms Utilization")
                        {
                            // Example: tableName ReportDisabledUsersInAD, query " where u.[Email]
                            // = 'x' " and resultJobId 7 give "Select count(*) from
                            // ReportDisabledUsersInAD u  where u.[Email] = 'x'  and jobId = 7".
                            sqlCommand = new SqlCommand("Select count(*) from " + _viewResult.tableName + " u " + query + " and jobId = " + _viewResult.resultJobId + "", sqlConnection);
                        }
                        else
                        {
                            // Example: tableName ReportSiteSummary, query " where [Title] like
                            // '%hr%' " and resultJobId 7 give "Select count(*) from
                            // ReportSiteSummary  where [Title] like '%hr%'  and jobId = 7"; the
                            // job id is written into the text rather than passed as a parameter.
                            sqlCommand = new SqlCommand("Select count(*) from " + _viewResult.tableName + " " + query + " and jobId = " + _viewResult.resultJobId + "", sqlConnection);
                        }
                        // Reopened for the count and the insert; it is closed again only after the
                        // insert has run.
                        sqlConnection.Open();
                        // COUNT(*) comes back as a boxed int, so the direct cast holds; the count
                        // is taken before the insert and shown as FilteredRecordCount further
                        // down.
                        int resultlength = (int)sqlCommand.ExecuteScalar();
                        // For these five reports the insert columns come from the grid's current
                        // headers, not from a data-model type, so ColumnNames is rebuilt here and
                        // overrides whatever GetCollectionClass set (for "List Item Metadata" it
                        // is rebuilt the same way a second time).
                        if (reportname == "List Hits - Monthly Usage" || reportname == "Page Hits - Monthly Usage" || reportname == "Site Hits Summary - Monthly Usage" || reportname == "Site Visitors - Monthly Usage" || reportname == "List Item Metadata")
                        {
                            // Sets ColumnNames to "[jobId]," followed by each grid header in
                            // brackets; with headers Site and Jan the result is
                            // "[jobId],[Site],[Jan]".
                            GetHeadersForMonthlyUsageReports();
                            // Removing "[jobId]," keeps jobId out of the visible select list:
                            // "[jobId],[Site],[Jan]" becomes "[Site],[Jan]". For every other
                            // report SelectColumns keeps the value it already has on the
                            // ViewResult.
                            _viewResult.SelectColumns = _viewResult.ColumnNames.Replace("[jobId],", "");
                        }
                        if (reportname == "Disabled Users in AD")
                        {
                            // For the joined reports, FilterQuery is a full join of the user table
                            // with its detail table, with the filter and the jobId condition
                            // applied; its runners pass the job id as @jobId.
                            _viewResult.FilterQuery = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], " +
                                            "s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDisabledUsersInAD u full join ReportDisabledSiteDetails s on " +
                                            "u.[Login_Name]= s.[Login_Name] " + query + "and u.jobId = @jobId";
                        }
                        else if (reportname == "Taxonomy Terms Utilization")
                        {
                            // Joins the term table to its detail table on Term_ID; query ends in a
                            // space, so "and u.jobId" follows it with a single space.
                            _viewResult.FilterQuery = "Select u.[Term], u.[Term_Path], u.[Term_Set], u.[Group], u.[Term_Store], s.[URL], s.[Title], s.[List_URL], s.[Content_Type], s.[Column_Name] " +
                                            "from ReportTaxonomyTermsUtilization u full join ReportTaxonomyTermsDetails s on u.[Term_ID]=s.[Term_ID] " + query + "and u.jobId = @jobId";
                        }
                        else if (reportname == "Content Type Utilization")
                        {
                            // Joins the content type table to its per-site detail table on
                            // Content_Type_ID; as in the other joined cases, the jobId is left as
                            // the parameter @jobId.
                            _viewResult.FilterQuery = "Select u.[Content_Type], u.[Parent_Name], u.[Group_Name], s.[URL], s.[Title], s.[List_Item_Usage_Count], s.[Total_List_Items_Count], s.[List_Items_Share] " +
                                            "from ReportContentTypeUtilization u full join ReportSiteContentDetails s on u.[Content_Type_ID]= s.[Content_Type_ID] " + query + "and u.jobId = @jobId";
                        }
                        else if (reportname == "Limited Access Permissions")
                        {
                            // Joins the limited-access user table to its site detail table on
                            // Login_Name, selecting five columns from u and four from s.
                            _viewResult.FilterQuery = "Select u.[Login_Name], u.[Display_Name], u.[Account_Type], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], s.[Permission_Levels] from " +
                                            "ReportLimitedAccessPermissions u full join ReportLimitedSiteDetails s on u.[Login_Name]= s.[Login_Name] " + query + "and u.jobId = @jobId";
                        }
                        else if (reportname == "Deleted Users in AD")
                        {
                            // Same shape as the disabled-users query, but over the deleted-users
                            // table and its site detail table, joined on Login_Name.
                            _viewResult.FilterQuery = "Select u.[Login_Name], u.[Display_Name], u.[Email], u.[Job_Title], s.[URL], s.[Title], s.[Type], " +
                                            "s.[Permission_Inherited_From], s.[Permission_Levels] from ReportDeletedUsersInAD u full join " +
                                            "ReportDeletedSiteDetails s on u.[Login_Name]= s.[Login_Name] " + query + "and u.jobId = @jobId";
                        }
                        else
                        {
                            // For every other report the stored query is the count statement with
                            // count(*) swapped for SelectColumns, so it keeps the same WHERE text
                            // and the literal jobId: "Select count(*) from T  where ... and jobId
                            // = 7" becomes "Select [Site],[Jan] from T  where ... and jobId = 7".
                            _viewResult.FilterQuery = sqlCommand.CommandText.Replace("count(*)", _viewResult.SelectColumns);
                        }
                        // query is reused here: the WHERE text it held is wrapped into an insert
                        // that copies the matching rows of the base table into FilterTempTable,
                        // using ColumnNames as both the target and the source column list.
                        if (_viewResult.ReportName == "Disabled Users in AD" || _viewResult.ReportName == "Deleted Users in AD" || _viewResult.ReportName == "Limited Access Permissions" || _viewResult.ReportName == "Content Type Utilization" || _viewResult.ReportName == "Taxonomy Terms Utilization")
                        {
                            // Joined reports copy only from the base table (alias u), not from the
                            // detail table. Example: "insert into FilterTempTable([Login_Name]
                            // ,[Email] ) Select [Login_Name] ,[Email]  from
                            // ReportDisabledUsersInAD u  where u.[Email] = 'x' and jobId = 7".
                            query = "insert into FilterTempTable(" + _viewResult.ColumnNames + ") Select " + _viewResult.ColumnNames + " from " + _viewResult.tableName + " u " + query + "and jobId = " + _viewResult.resultJobId + "";
                        }
                        else
                        {
                            // Example: ColumnNames "[URL] ,[Title] " and tableName
                            // ReportSiteSummary give "insert into FilterTempTable([URL] ,[Title] )
                            // Select [URL] ,[Title]  from ReportSiteSummary  where [Title] = 'a'
                            // and jobId = 7".
                            query = "insert into FilterTempTable(" + _viewResult.ColumnNames + ") Select " + _viewResult.ColumnNames + " from " + _viewResult.tableName + " " + query + "and jobId = " + _viewResult.resultJobId + "";
                        }

                        // Runs on the connection that is still open from the count.
                        sqlCommand = new SqlCommand(query, sqlConnection);
                        sqlCommand.ExecuteNonQuery();
                        // Closed before the await, so no connection is held open while the grid
                        // loads.
                        sqlConnection.Close();
                        // From here on the grid shows FilterTempTable instead of the report table;
                        // Clear filter and the all-records mode point it back at tableName.
                        await _viewResult.LoadGridData("FilterTempTable");
                        _viewResult.resultViewGrid.Visibility = Visibility.Visible;
                        // The main window is expected to be the Home window; its status panel is
                        // hidden once the filtered grid is visible.
                        Home hm = Application.Current.MainWindow as Home;
                        hm.StatusPanel.Visibility = Visibility.Hidden;
                        // The count taken before the insert is what the result view shows as the
                        // number of filtered records.
                        _viewResult.FilteredRecordCount = resultlength;
                        // Shown only after every step above has succeeded, so Clear filter is
                        // offered only when a filter is really active.
                        ClearFilterButton.Visibility = Visibility.Visible;
                    }
                    catch (Exception ex)
                    {
                        // Any failure of the open, the count, the insert or the reload ends up
                        // here.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "FilterOk_Click", ex.Message);
                        // Undoes the flag set at the start of this branch, so a failed attempt
                        // does not leave the view marked as filtered.
                        _viewResult.IsFilterApplied = false;
                        // Returns before the closing steps, so the dialog stays open and
                        // canOpenFilter keeps its current value.
                        return;
                    }
                }
                // The window closes after both modes once the steps above have completed; a
                // failed filter leaves it open.
                _viewResult.canOpenFilter = true;
                // Set before Close, as in CancelButton_Click, so the caller sees true once the
                // window is gone.
                filterWindow.DialogResult = true;
                filterWindow.Close();
            }
            catch (Exception ex)
            {
                // Logs errors from the all-records reload or from the closing steps; nothing else
                // is reset.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "FilterOk_Click", ex.Message);
            }
            #endregion
        }

        /// <summary>
        /// Method to get the formed query for filter.
        /// </summary>
        private string GetQueryForFilter()
        {
            // Stays empty when the main row's operator text maps to nothing in GetOperator, so
            // that row then adds no condition.
            string result = "";
            try
            {
                // ColumnComboBox is bound to comboboxFilterList in Page_Loaded with the first
                // entry selected; if that list is empty, comboboxModel is null, reading Name
                // throws, and the method returns "" through the catch below.
                ComboboxModel comboboxModel = ColumnComboBox.SelectedItem as ComboboxModel;
                // Name is the property name (or, for "List Item Metadata", the grid header) and is
                // used as the SQL column name inside square brackets.
                string columnField = comboboxModel.Name;
                // One of the eight phrases in operatorList, or null if nothing is selected.
                string selectoperator = OperatorComboBox.SelectedItem as string;
                // Single quotes are doubled so the value fits inside the quoted literal: O'Brien
                // becomes O''Brien. The main row's value is not trimmed, unlike the extra rows.
                string filter = EscapeSqlValue(FilterValueTextBox.Text);
                // Yields a comparison operator, "%" for begins-with, "%%" for contains, or "" for
                // anything else.
                string operatorselect = GetOperator(selectoperator);
                // The main row adds its condition even when the value box is empty, for example "
                // where [Title] = '' ".
                if (operatorselect != "")
                {
                    // These five report names prefix every column with u., matching the alias that
                    // FilterOk_Click gives the base table.
                    if (_viewResult.ReportName == "Disabled Users in AD" || _viewResult.ReportName == "Deleted Users in AD" || _viewResult.ReportName == "Limited Access Permissions" || _viewResult.ReportName == "Content Type Utilization" || _viewResult.ReportName == "Taxonomy Terms Utilization")
                    {
                        if (operatorselect == "%")
                        {
                            // Begins with: only a trailing wildcard, so abc becomes like 'abc%'.
                            result = " where u.[" + columnField + "] like '" + filter + "%' ";
                        }
                        else if (operatorselect == "%%")
                        {
                            // Contains: wildcards on both sides, so abc becomes like '%abc%'.
                            result = " where u.[" + columnField + "] like '%" + filter + "%' ";
                        }
                        else
                        {
                            // Example: column Email, "is not equal to", value x gives " where
                            // u.[Email] != 'x' ". The value is written as a quoted literal
                            // whatever the column's type.
                            result = " where u.[" + columnField + "] " + operatorselect + " '" + filter + "' ";
                        }
                    }
                    else
                    {
                        if (operatorselect == "%")
                        {
                            // Example: column Title, "begins with", value Team gives " where
                            // [Title] like 'Team%' ".
                            result = " where [" + columnField + "] like '" + filter + "%' ";
                        }
                        else if (operatorselect == "%%")
                        {
                            // Example: column Title, "contains", value hr gives " where [Title]
                            // like '%hr%' ".
                            result = " where [" + columnField + "] like '%" + filter + "%' ";
                        }
                        else
                        {
                            // Example: column Item_Count, "is greater than", value 10 gives "
                            // where [Item_Count] > '10' ".
                            result = " where [" + columnField + "] " + operatorselect + " '" + filter + "' ";
                        }
                    }
                }

                // Extra condition rows are read in the order they appear in the panel, which is
                // the order they were added, and each is appended after the text built so far.
                foreach (var row in MoreColumnsPanel.Children)
                {
                    // Children that are not FilterShowMoreColumns rows give null here and are
                    // skipped.
                    FilterShowMoreColumns showMoreColumns = row as FilterShowMoreColumns;

                    if (showMoreColumns != null)
                    {
                        // Each row has its own column choice, drawn from the same
                        // comboboxFilterList as the main row; as with the main row, no selection
                        // throws and ends the method through the catch.
                        comboboxModel = showMoreColumns.columnName.SelectedItem as ComboboxModel;

                        columnField = comboboxModel.Name;

                        // Read from the row's own operator combo box, which shows the same
                        // operatorList.
                        selectoperator = showMoreColumns.MoreColCombo.SelectedItem as string;

                        // Escaped the same way as the main row's value before the trim below.
                        filter = EscapeSqlValue(showMoreColumns.valueText.Text);

                        // Trimming means a value made only of spaces becomes "" and the row is
                        // skipped by the check below.
                        if (!String.IsNullOrEmpty(filter)) { filter = filter.Trim(); }

                        // Same mapping as the main row: a comparison operator, "%", "%%" or "".
                        operatorselect = GetOperator(selectoperator);

                        // An extra row counts only when both its operator and its trimmed value
                        // are filled in; rows left blank are ignored.
                        if (operatorselect != "" && filter != "")
                        {
                            // ct is the connector placed between the clause built so far and this
                            // row's condition, taken from the row's And and Or radio buttons.
                            string ct = "";
                            // Conditions are chained without parentheses, so SQL's own precedence
                            // applies: rows A, "or B" and "and C" read "A or B and C", which SQL
                            // evaluates as A or (B and C).
                            if (showMoreColumns.andRadioButton.IsChecked == true) { ct = " and "; }
                            else if (showMoreColumns.orRadioButton.IsChecked == true) { ct = " or "; }
                            // The u. prefix follows the same five-report rule as the main row, so
                            // all conditions in one query use the same form.
                            if (_viewResult.ReportName == "Disabled Users in AD" || _viewResult.ReportName == "Deleted Users in AD" || _viewResult.ReportName == "Limited Access Permissions" || _viewResult.ReportName == "Content Type Utilization" || _viewResult.ReportName == "Taxonomy Terms Utilization")
                            {
                                if (operatorselect == "%")
                                {
                                    // Example: existing " where u.[Email] = 'x' ", And, column
                                    // Title, begins with, value Hr gives " where u.[Email] = 'x'
                                    // and  u.[Title] like 'Hr%' ".
                                    result = result + " " + ct + " u.[" + columnField + "] like '" + filter + "%' ";
                                }
                                else if (operatorselect == "%%")
                                {
                                    // Example: with Or, column Title and value hr, the text " or
                                    // u.[Title] like '%hr%' " is appended.
                                    result = result + ct + " u.[" + columnField + "] like '%" + filter + "%' ";
                                }
                                else
                                {
                                    // Example: with And, column Job_Title, is equal to, value
                                    // Manager, the text " and  u.[Job_Title] = 'Manager' " is
                                    // appended.
                                    result = result + ct + " u.[" + columnField + "] " + operatorselect + " '" + filter + "' ";
                                }
                            }
                            else
                            {
                                if (operatorselect == "%")
                                {
                                    // Example: with And, column URL and value http, the text "
                                    // and [URL] like 'http%' " is appended.
                                    result = result + " " + ct + "[" + columnField + "] like '" + filter + "%' ";
                                }
                                else if (operatorselect == "%%")
                                {
                                    // Example: with Or, column Title and value hr, the text " or
                                    // [Title] like '%hr%' " is appended.
                                    result = result + ct + " [" + columnField + "] like '%" + filter + "%' ";
                                }
                                else
                                {
                                    // Example: with And, column Size, is less than or equal to,
                                    // value 100, the text " and  [Size] <= '100' " is appended.
                                    result = result + ct + " [" + columnField + "] " + operatorselect + " '" + filter + "' ";
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // On an error the clause built so far is kept and returned; the main row's clause
                // is lost only when the failure happens before it is set.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "GetQueryForFilter", ex.Message);
            }
            // Each piece ends in a space, which lets FilterOk_Click append "and jobId = ..."
            // directly.
            return result;
        }

        /// <summary>
        /// Escapes single quotes so a value can be placed inside an SQL string literal.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            // A null value is returned as null; otherwise each ' becomes '', for example it's
            // becomes it''s, so the value cannot end the surrounding quoted literal.
            return value == null ? value : value.Replace("'", "''");
        }

        /// <summary>
        /// Method to get operator
        /// </summary>
        private string GetOperator(string operatorselect)
        {
            // Phrases that are not in the switch below, including null, leave this empty, and the
            // callers then skip the condition.
            string selectOperator = "";
            try
            {
                // A switch on a null string matches no case, so a combo box with no selection
                // gives "".
                switch (operatorselect)
                {
                    // The phrases here must match operatorList exactly; a phrase changed in one
                    // place but not the other maps to "" and is dropped.
                    case "is equal to":
                        selectOperator = "=";
                        break;
                    case "is not equal to":
                        // SQL Server accepts != as well as <> for "not equal".
                        selectOperator = "!=";
                        break;
                    case "is greater than":
                        selectOperator = ">";
                        break;
                    case "is less than":
                        selectOperator = "<";
                        break;
                    case "is greater than or equal to":
                        selectOperator = ">=";
                        break;
                    case "is less than or equal to":
                        selectOperator = "<=";
                        break;
                    case "begins with":
                        // "%" is not a SQL operator but a marker that GetQueryForFilter turns into
                        // like 'value%'.
                        selectOperator = "%";
                        break;
                    case "contains":
                        // "%%" is likewise a marker, turned into like '%value%'.
                        selectOperator = "%%";
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any error is logged and the operator stays "".
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "GetOperator", ex.Message);
            }
            return selectOperator;
        }

        /// <summary>
        /// Method to add another column filter row.
        /// </summary>
        private void AddColumnFilter_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // columnCount caps the button at 8 added rows; the row that Page_Loaded adds is not
            // counted, so the panel can hold up to 9 extra conditions.
            if (columnCount < 8)
            {
                columnCount++;
                // Every row gets the same operatorList and comboboxFilterList instances, so they
                // all offer the same choices as the main row.
                FilterShowMoreColumns showMoreColumns = new FilterShowMoreColumns(operatorList, comboboxFilterList);
                // Inserting at Count appends to the end, and GetQueryForFilter joins rows in panel
                // order, so a new row's condition is always appended last.
                MoreColumnsPanel.Children.Insert(MoreColumnsPanel.Children.Count, showMoreColumns);
            }
        }

        /// <summary>
        /// Fills comboboxFilterList with the columns the user can filter on, chosen by reportname.
        /// For most reports they are the properties of a view-model type: DisplayName is the label
        /// and Name is the SQL column name. "List Item Metadata" uses the grid headers instead. The
        /// list is appended to and not cleared here; each view type must expose property names that
        /// exist as columns in the report's table, or the WHERE clause built from them will not
        /// run.
        /// </summary>
        public void LoadReportColumns()
        {
            try
            {
                // The connection string is only needed for the SharePointContext below.
                DBConnectionString objDbConnection = new DBConnectionString();
                string connectionString = objDbConnection.GetConnectionString();
                // Only columnFields is cleared here; comboboxFilterList keeps any entries it
                // already has.
                columnFields.Clear();

                // The context is created from the connection string and disposed when the switch
                // finishes, even if a case throws.
                using (var context = new SharePointContext(connectionString))
                {
                    // A name that matches no case leaves comboboxFilterList empty, and the column
                    // combo box then has nothing to offer.
                    switch (reportname)
                    {
                        // PropertyDescriptor.DisplayName returns the DisplayName attribute's text
                        // when the property has one, and the property name otherwise, so labels
                        // can differ from the SQL column names kept in Name.
                        case "Content Alerts":
                            PropertyDescriptorCollection cb = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportContentAlertsView));
                            foreach (PropertyDescriptor propertyDescriptor in cb)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportContentDatabases in GetCollectionClass; the filter
                        // columns come from the view type, while the copied columns come from the
                        // data-model type.
                        case "Content Databases":
                            PropertyDescriptorCollection cc1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportContentDatabasesView));
                            foreach (PropertyDescriptor propertyDescriptor in cc1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // One of the five joined reports: these property names are used with the
                        // prefix u., so they must be columns of the base table
                        // ReportContentTypeUtilization, not of its detail table.
                        case "Content Type Utilization":
                            PropertyDescriptorCollection cc2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportContentTypeUtilizationView));
                            foreach (PropertyDescriptor propertyDescriptor in cc2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportFileTypes in GetCollectionClass; property order here is
                        // the order the column combo box shows.
                        case "File Types":
                            PropertyDescriptorCollection cc3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportFileTypesView));
                            foreach (PropertyDescriptor propertyDescriptor in cc3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportInactiveUsers; any property on the view type, including
                        // an Id-like one, becomes a filter choice, because only
                        // GetColumnsForFilter leaves out "id".
                        case "Inactive Users":
                            PropertyDescriptorCollection cd = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportInactiveUsersView));
                            foreach (PropertyDescriptor propertyDescriptor in cd)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportInvitedUsersFeatureStatus in GetCollectionClass.
                        case "Invited Users - Feature Status":
                            PropertyDescriptorCollection ce = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportInvitedUsersFeatureStatusView));
                            foreach (PropertyDescriptor propertyDescriptor in ce)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListActivity; a property added to the view type shows
                        // up here with no other change.
                        case "List Activity":
                            PropertyDescriptorCollection cf = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListActivityView));
                            foreach (PropertyDescriptor propertyDescriptor in cf)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListColumns in GetCollectionClass.
                        case "List Columns":
                            PropertyDescriptorCollection cc4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListColumnsView));
                            foreach (PropertyDescriptor propertyDescriptor in cc4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Same pattern as the other cases, only with fld as the loop name; pairs
                        // with ReportListHits.
                        case "List Hits":
                            PropertyDescriptorCollection cg = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListHitsView));
                            foreach (PropertyDescriptor fld in cg)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = fld.DisplayName,
                                    Name = fld.Name
                                });
                            }
                            break;

                        // Monthly usage report: the filter columns come from this view type, but
                        // FilterOk_Click rebuilds the insert columns from the grid headers.
                        case "List Hits - Monthly Usage":
                            PropertyDescriptorCollection ch = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListHitsMonthlyUsageView));
                            foreach (PropertyDescriptor propertyDescriptor in ch)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Column choices come from the grid's headers, so the header text serves
                        // as both the label and the SQL column name; FilterOk_Click uses the same
                        // headers for the insert list.
                        case "List Item Metadata":
                            try
                            {
                                // Reads the column headers of the result view's grid at the moment
                                // the page loads.
                                foreach (GridViewColumn column in _viewResult.ReportGridView.Columns)
                                {
                                    comboboxFilterList.Add(new ComboboxModel()
                                    {
                                        DisplayName = column.Header.ToString(),
                                        Name = column.Header.ToString()
                                    });
                                }
                            }
                            catch (Exception)
                            {
                            }

                            // An exception while reading the headers is dropped silently, leaving
                            // whatever entries were added before it.
                            break;

                        // Pairs with ReportListItemSummary in GetCollectionClass.
                        case "List Item Summary":
                            PropertyDescriptorCollection ci = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListItemSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in ci)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListSummary; the property names must be columns of that
                        // report's table.
                        case "List Summary":
                            PropertyDescriptorCollection cj = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in cj)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListViews in GetCollectionClass.
                        case "List Views":
                            PropertyDescriptorCollection ck = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListViewsView));
                            foreach (PropertyDescriptor propertyDescriptor in ck)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListVisits in GetCollectionClass.
                        case "List Visits":
                            PropertyDescriptorCollection cl = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListVisitsView));
                            foreach (PropertyDescriptor propertyDescriptor in cl)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The view type is spelled with "WorkFlow" while GetCollectionClass uses
                        // ReportListWorkflowSettings; the two are looked up separately, so
                        // renaming one does not affect the other.
                        case "List Workflow Settings":
                            PropertyDescriptorCollection cm = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListWorkFlowSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cm)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Paired with ReportListWorkflowStatus in GetCollectionClass, again under
                        // the "WorkFlow" spelling on the view side.
                        case "List Workflow Status":
                            PropertyDescriptorCollection cn = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportListWorkFlowStatusView));
                            foreach (PropertyDescriptor propertyDescriptor in cn)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportManagedMetadataCollection in GetCollectionClass.
                        case "Managed Metadata Collection":
                            PropertyDescriptorCollection co = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportManagedMetadataCollectionView));
                            foreach (PropertyDescriptor propertyDescriptor in co)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportPageHits in GetCollectionClass.
                        case "Page Hits":
                            PropertyDescriptorCollection cp = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportPageHitsView));
                            foreach (PropertyDescriptor propertyDescriptor in cp)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Monthly usage report: as with the other monthly cases, the insert
                        // columns are rebuilt from the grid headers in FilterOk_Click.
                        case "Page Hits - Monthly Usage":
                            PropertyDescriptorCollection cq = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportPageHitsMonthlyUsageView));
                            foreach (PropertyDescriptor propertyDescriptor in cq)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportPageVisits in GetCollectionClass.
                        case "Page Visits":
                            PropertyDescriptorCollection cr = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportPageVisitsView));
                            foreach (PropertyDescriptor propertyDescriptor in cr)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportPublishingPagesAndLayouts in GetCollectionClass.
                        case "Publishing Pages and Layouts":
                            PropertyDescriptorCollection cs = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportPublishingPagesAndLayoutsView));
                            foreach (PropertyDescriptor propertyDescriptor in cs)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportRecycleBinSummary in GetCollectionClass.
                        case "Recycle Bin Summary":
                            PropertyDescriptorCollection ct = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportRecycleBinSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in ct)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteActivity in GetCollectionClass.
                        case "Site Activity":
                            PropertyDescriptorCollection cu = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteActivityView));
                            foreach (PropertyDescriptor propertyDescriptor in cu)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionSummary in GetCollectionClass.
                        case "Site Collection Summary":
                            PropertyDescriptorCollection cv = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteCollectionSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in cv)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteHitsSummary; the monthly variant is the case below.
                        case "Site Hits Summary":
                            PropertyDescriptorCollection cw = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteHitsSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in cw)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Monthly usage report; FilterOk_Click checks for this name before
                        // choosing the header-based column list.
                        case "Site Hits Summary - Monthly Usage":
                            PropertyDescriptorCollection cx = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteHitsSummaryMonthlyUsageView));
                            foreach (PropertyDescriptor propertyDescriptor in cx)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteSummary in GetCollectionClass.
                        case "Site Summary":
                            PropertyDescriptorCollection cy = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in cy)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteUsageSummary in GetCollectionClass.
                        case "Site Usage Summary":
                            PropertyDescriptorCollection cz = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteUsageSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in cz)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteVisitors; the monthly variant is listed further
                        // down.
                        case "Site Visitors":
                            PropertyDescriptorCollection da = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteVisitorsView));
                            foreach (PropertyDescriptor propertyDescriptor in da)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Last of the four monthly usage reports, all of which take their insert
                        // columns from the grid headers.
                        case "Site Visitors - Monthly Usage":
                            PropertyDescriptorCollection cc = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportSiteVisitorsMonthlyUsageView));
                            foreach (PropertyDescriptor propertyDescriptor in cc)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportStaleDocuments in GetCollectionClass.
                        case "Stale Documents":
                            PropertyDescriptorCollection cd1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportStaleDocumentsView));
                            foreach (PropertyDescriptor propertyDescriptor in cd1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportStaleLists in GetCollectionClass.
                        case "Stale Lists":
                            PropertyDescriptorCollection ce1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportStaleListsView));
                            foreach (PropertyDescriptor propertyDescriptor in ce1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportStaleSites in GetCollectionClass.
                        case "Stale Sites":
                            PropertyDescriptorCollection cf1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportStaleSitesView));
                            foreach (PropertyDescriptor propertyDescriptor in cf1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Joined report: the filter columns get the prefix u. and are matched
                        // against ReportTaxonomyTermsUtilization, the side that holds Term_ID.
                        case "Taxonomy Terms Utilization":
                            PropertyDescriptorCollection cg1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportTaxonomyTermsUtilizationView));
                            foreach (PropertyDescriptor propertyDescriptor in cg1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportVersionHistory in GetCollectionClass.
                        case "Version History":
                            PropertyDescriptorCollection ch1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportVersionHistoryView));
                            foreach (PropertyDescriptor propertyDescriptor in ch1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebApplicationSummary in GetCollectionClass.
                        case "Web Application Summary":
                            PropertyDescriptorCollection ci1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportWebApplicationSummaryView));
                            foreach (PropertyDescriptor propertyDescriptor in ci1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebPages in GetCollectionClass.
                        case "Web Pages":
                            PropertyDescriptorCollection cj1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportWebPagesView));
                            foreach (PropertyDescriptor propertyDescriptor in cj1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebPartsUtilization; this is separate from the "Web
                        // Parts" configuration report.
                        case "Web Parts Utilization":
                            PropertyDescriptorCollection ck1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.UsageReports.ReportWebPartsUtilizationView));
                            foreach (PropertyDescriptor propertyDescriptor in ck1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The view types from here on come from the SecurityReports namespace;
                        // this one pairs with ReportAuthenticationProviders.
                        case "Authentication Providers":
                            PropertyDescriptorCollection cl1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportAuthenticationProvidersView));
                            foreach (PropertyDescriptor propertyDescriptor in cl1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Joined report: the columns offered must exist in ReportDeletedUsersInAD,
                        // because the prefix u. refers to that table in every query.
                        case "Deleted Users in AD":
                            PropertyDescriptorCollection cm1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportDeletedUsersInADView));
                            foreach (PropertyDescriptor propertyDescriptor in cm1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Joined report: these properties are filtered as u.[Name] against
                        // ReportDisabledUsersInAD, not against the site detail table.
                        case "Disabled Users in AD":
                            PropertyDescriptorCollection cn1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportDisabledUsersInADView));
                            foreach (PropertyDescriptor propertyDescriptor in cn1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportEffectivePermissionsOfListItems in GetCollectionClass.
                        case "Effective Permissions of List Items":
                            PropertyDescriptorCollection co1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportEffectivePermissionsOfListItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in co1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportEffectivePermissionsOfLists in GetCollectionClass.
                        case "Effective Permissions of Lists":
                            PropertyDescriptorCollection cp1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportEffectivePermissionsOfListsView));
                            foreach (PropertyDescriptor propertyDescriptor in cp1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportEffectivePermissionsOfSites in GetCollectionClass.
                        case "Effective Permissions of Sites":
                            PropertyDescriptorCollection cq1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportEffectivePermissionsOfSitesView));
                            foreach (PropertyDescriptor propertyDescriptor in cq1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The report name and the type name differ: this report uses the
                        // SameAsParentPermissions view here and ReportSameAsParentPermissions in
                        // GetCollectionClass.
                        case "Inheritance Broken but no changes to Permission":
                            PropertyDescriptorCollection cr1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSameAsParentPermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cr1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Joined report: the prefix u. points these columns at
                        // ReportLimitedAccessPermissions.
                        case "Limited Access Permissions":
                            PropertyDescriptorCollection cs1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportLimitedAccessPermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cs1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListFoldersSecurity in GetCollectionClass.
                        case "List Folders Security":
                            PropertyDescriptorCollection ct1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListFoldersSecurityView));
                            foreach (PropertyDescriptor propertyDescriptor in ct1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListItemSecurity in GetCollectionClass.
                        case "List Item Security":
                            PropertyDescriptorCollection cu1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListItemSecurityView));
                            foreach (PropertyDescriptor propertyDescriptor in cu1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListItemsWithEmptyPermission in GetCollectionClass.
                        case "List Items with Empty Permission":
                            PropertyDescriptorCollection cv1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListItemsWithEmptyPermissionView));
                            foreach (PropertyDescriptor propertyDescriptor in cv1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListItemsWithUniquePermissions in GetCollectionClass.
                        case "List Items with Unique Permissions":
                            PropertyDescriptorCollection cw1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListItemsWithUniquePermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cw1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListPermissions in GetCollectionClass.
                        case "List Permissions":
                            PropertyDescriptorCollection cx1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListPermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cx1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListsWithEmptyPermission in GetCollectionClass.
                        case "Lists with Empty Permission":
                            PropertyDescriptorCollection cy1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListsWithEmptyPermissionView));
                            foreach (PropertyDescriptor propertyDescriptor in cy1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListsWithUniquePermissions in GetCollectionClass.
                        case "Lists with Unique Permissions":
                            PropertyDescriptorCollection cz1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportListsWithUniquePermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cz1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionAdministrators in GetCollectionClass.
                        case "Site Collection Administrators":
                            PropertyDescriptorCollection da1 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSiteCollectionAdministratorsView));
                            foreach (PropertyDescriptor propertyDescriptor in da1)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteGroupSettings in GetCollectionClass.
                        case "Site Group Settings":
                            PropertyDescriptorCollection cc5 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSiteGroupSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cc5)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSitePermissionLevels in GetCollectionClass.
                        case "Site Permission Levels":
                            PropertyDescriptorCollection cf2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSitePermissionLevelsView));
                            foreach (PropertyDescriptor propertyDescriptor in cf2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSitePermissions in GetCollectionClass.
                        case "Site Permissions":
                            PropertyDescriptorCollection ch2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSitePermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in ch2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteSecurity in GetCollectionClass.
                        case "Site Security":
                            PropertyDescriptorCollection ci2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSiteSecurityView));
                            foreach (PropertyDescriptor propertyDescriptor in ci2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSitesWithEmptyPermission in GetCollectionClass.
                        case "Sites with Empty Permission":
                            PropertyDescriptorCollection cj2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSitesWithEmptyPermissionView));
                            foreach (PropertyDescriptor propertyDescriptor in cj2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSitesWithUniquePermissions; last of the SecurityReports
                        // views.
                        case "Sites with Unique Permissions":
                            PropertyDescriptorCollection ck2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.SecurityReports.ReportSitesWithUniquePermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in ck2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The view types from here on come from the AuditReports namespace; this
                        // one pairs with ReportAuditCheckedInItems.
                        case "Audit Checked-In Items":
                            PropertyDescriptorCollection cl2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditCheckedInItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cl2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditCheckedOutItems in GetCollectionClass.
                        case "Audit Checked-Out Items":
                            PropertyDescriptorCollection cm2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditCheckedOutItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cm2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditCopiedItems in GetCollectionClass.
                        case "Audit Copied Items":
                            PropertyDescriptorCollection cn2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditCopiedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cn2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditCustomEvents in GetCollectionClass.
                        case "Audit Custom Events":
                            PropertyDescriptorCollection co2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditCustomEventsView));
                            foreach (PropertyDescriptor propertyDescriptor in co2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditDeletedLists in GetCollectionClass.
                        case "Audit Deleted Lists":
                            PropertyDescriptorCollection cp2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditDeletedListsView));
                            foreach (PropertyDescriptor propertyDescriptor in cp2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditDeletedSites in GetCollectionClass.
                        case "Audit Deleted Sites":
                            PropertyDescriptorCollection cq2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditDeletedSitesView));
                            foreach (PropertyDescriptor propertyDescriptor in cq2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditGroupMemberChanges in GetCollectionClass.
                        case "Audit Group Member Changes":
                            PropertyDescriptorCollection cr2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditGroupMemberChangesView));
                            foreach (PropertyDescriptor propertyDescriptor in cr2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditItemActions in GetCollectionClass.
                        case "Audit Item Actions":
                            PropertyDescriptorCollection cs2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditItemActionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cs2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditLogTrimming in GetCollectionClass.
                        case "Audit Log Trimming":
                            PropertyDescriptorCollection ct2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditLogTrimmingView));
                            foreach (PropertyDescriptor propertyDescriptor in ct2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditPageVisits; distinct from the usage report "Page
                        // Visits" above.
                        case "Audit Page Visits":
                            PropertyDescriptorCollection cu2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditPageVisitsView));
                            foreach (PropertyDescriptor propertyDescriptor in cu2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditPermissionChanges in GetCollectionClass.
                        case "Audit Permission Changes":
                            PropertyDescriptorCollection cv2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditPermissionChangesView));
                            foreach (PropertyDescriptor propertyDescriptor in cv2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditPermissionLevelChanges in GetCollectionClass.
                        case "Audit Permission Level Changes":
                            PropertyDescriptorCollection cw2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditPermissionLevelChangesView));
                            foreach (PropertyDescriptor propertyDescriptor in cw2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditProfileChanged in GetCollectionClass.
                        case "Audit Profile Changed":
                            PropertyDescriptorCollection cx2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditProfileChangedView));
                            foreach (PropertyDescriptor propertyDescriptor in cx2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditRenamedItems in GetCollectionClass.
                        case "Audit Renamed Items":
                            PropertyDescriptorCollection cy2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditRenamedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cy2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditRestoredItems in GetCollectionClass.
                        case "Audit Restored Items":
                            PropertyDescriptorCollection cz2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditRestoredItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cz2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditSearch in GetCollectionClass.
                        case "Audit Search":
                            PropertyDescriptorCollection da2 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditSearchView));
                            foreach (PropertyDescriptor propertyDescriptor in da2)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditSettingsChanges in GetCollectionClass.
                        case "Audit Settings Changes":
                            PropertyDescriptorCollection cc6 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditSettingsChangesView));
                            foreach (PropertyDescriptor propertyDescriptor in cc6)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAuditVisitedItems in GetCollectionClass.
                        case "Audit Visited Items":
                            PropertyDescriptorCollection cf3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportAuditVisitedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cf3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The report name carries parentheses, so the case label must match it
                        // character for character; pairs with
                        // ReportCheckedOutDocumentsLibraryOnly.
                        case "Checked Out Documents (Library Only)":
                            PropertyDescriptorCollection ch3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportCheckedOutDocumentsLibraryOnlyView));
                            foreach (PropertyDescriptor propertyDescriptor in ch3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportFarmFeatures in GetCollectionClass.
                        case "Farm Features":
                            PropertyDescriptorCollection ci3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportFarmFeaturesView));
                            foreach (PropertyDescriptor propertyDescriptor in ci3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportLastDeletedItems in GetCollectionClass.
                        case "Last Deleted Items":
                            PropertyDescriptorCollection cj3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportLastDeletedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cj3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportLastModifiedItems in GetCollectionClass.
                        case "Last Modified Items":
                            PropertyDescriptorCollection ck3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportLastModifiedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in ck3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportNewlyAddedItems in GetCollectionClass.
                        case "Newly Added Items":
                            PropertyDescriptorCollection cl3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportNewlyAddedItemsView));
                            foreach (PropertyDescriptor propertyDescriptor in cl3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSandboxedSolutions in GetCollectionClass.
                        case "Sandboxed Solutions":
                            PropertyDescriptorCollection cm3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportSandboxedSolutionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cm3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionFeatures in GetCollectionClass.
                        case "Site Collection Features":
                            PropertyDescriptorCollection cn3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportSiteCollectionFeaturesView));
                            foreach (PropertyDescriptor propertyDescriptor in cn3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The only case that also records each property's CLR type name (such as
                        // String or Int32) on the ComboboxModel; the query builder here reads only
                        // Name.
                        case "Site Features":
                            PropertyDescriptorCollection cp3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportSiteFeaturesView));
                            foreach (PropertyDescriptor propertyDescriptor in cp3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name,
                                    Type = propertyDescriptor.PropertyType.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebApplicationFeatures in GetCollectionClass.
                        case "Web Application Features":
                            PropertyDescriptorCollection cq3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportWebApplicationFeaturesView));
                            foreach (PropertyDescriptor propertyDescriptor in cq3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebApplicationUserPermissions in GetCollectionClass.
                        case "Web Application User Permissions":
                            PropertyDescriptorCollection cr3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportWebApplicationUserPermissionsView));
                            foreach (PropertyDescriptor propertyDescriptor in cr3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebPartPagesSecurity; last of this run of AuditReports
                        // views.
                        case "Web Part Pages Security":
                            PropertyDescriptorCollection cs3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportWebPartPagesSecurityView));
                            foreach (PropertyDescriptor propertyDescriptor in cs3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The view types from here on come from ConfigurationReports; this one
                        // pairs with ReportAlternateAccessMappings.
                        case "Alternate Access Mappings":
                            PropertyDescriptorCollection ct3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportAlternateAccessMappingsView));
                            foreach (PropertyDescriptor propertyDescriptor in ct3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportAlternateAccessMappingsExternalResource in
                        // GetCollectionClass.
                        case "Alternate Access Mappings - External Resource":
                            PropertyDescriptorCollection cu3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportAlternateAccessMappingsExternalResourceView));
                            foreach (PropertyDescriptor propertyDescriptor in cu3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportDataRetrievalSettings in GetCollectionClass.
                        case "Data Retrieval Settings":
                            PropertyDescriptorCollection cv3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportDataRetrievalSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cv3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListGeneralSettings in GetCollectionClass.
                        case "List General Settings":
                            PropertyDescriptorCollection cw3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportListGeneralSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cw3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListTemplates in GetCollectionClass.
                        case "List Templates":
                            PropertyDescriptorCollection cx3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportListTemplatesView));
                            foreach (PropertyDescriptor propertyDescriptor in cx3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportManagedPaths in GetCollectionClass.
                        case "Managed Paths":
                            PropertyDescriptorCollection cy3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportManagedPathsView));
                            foreach (PropertyDescriptor propertyDescriptor in cy3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionWorkflowTemplates in GetCollectionClass.
                        case "Site Collection Workflow Templates":
                            PropertyDescriptorCollection cz3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteCollectionWorkflowTemplatesView));
                            foreach (PropertyDescriptor propertyDescriptor in cz3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteColumns in GetCollectionClass.
                        case "Site Columns":
                            PropertyDescriptorCollection da3 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteColumnsView));
                            foreach (PropertyDescriptor propertyDescriptor in da3)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteContentTypes in GetCollectionClass.
                        case "Site Content Types":
                            PropertyDescriptorCollection cc7 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteContentTypesView));
                            foreach (PropertyDescriptor propertyDescriptor in cc7)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteSettings in GetCollectionClass.
                        case "Site Settings":
                            PropertyDescriptorCollection cf4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cf4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteTemplates in GetCollectionClass.
                        case "Site Templates":
                            PropertyDescriptorCollection ch4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteTemplatesView));
                            foreach (PropertyDescriptor propertyDescriptor in ch4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteWorkflows in GetCollectionClass.
                        case "Site Workflows":
                            PropertyDescriptorCollection ci4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSiteWorkflowsView));
                            foreach (PropertyDescriptor propertyDescriptor in ci4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The report name is spelled "E-Mail", while the types drop the hyphen:
                        // ReportWebApplicationEmailSettingsView here and
                        // ReportWebApplicationEmailSettings in GetCollectionClass.
                        case "Web Application E-Mail Settings":
                            PropertyDescriptorCollection cj4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportWebApplicationEmailSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cj4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebApplicationGeneralSettings in GetCollectionClass.
                        case "Web Application General Settings":
                            PropertyDescriptorCollection ck4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportWebApplicationGeneralSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in ck4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The configuration report "Web Parts" uses ReportWebPartsView here but
                        // ReportConfigWebParts in GetCollectionClass.
                        case "Web Parts":
                            PropertyDescriptorCollection cl4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportWebPartsView));
                            foreach (PropertyDescriptor propertyDescriptor in cl4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The view types from here on come from PolicyReports; this one pairs with
                        // ReportRegionalSettings.
                        case "Regional Settings":
                            PropertyDescriptorCollection cm4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportRegionalSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cm4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportResourceThrottlingSettings in GetCollectionClass.
                        case "Resource Throttling Settings":
                            PropertyDescriptorCollection cn4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportResourceThrottlingSettingsView));
                            foreach (PropertyDescriptor propertyDescriptor in cn4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSharePointDesignerSettingsSiteCollectionLevel in
                        // GetCollectionClass.
                        case "SharePoint Designer Settings - Site Collection Level":
                            PropertyDescriptorCollection co4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSharePointDesignerSettingsSiteCollectionLevelView));
                            foreach (PropertyDescriptor propertyDescriptor in co4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSharePointDesignerSettingsWebApplicationLevel in
                        // GetCollectionClass.
                        case "SharePoint Designer Settings - Web Application Level":
                            PropertyDescriptorCollection cp4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSharePointDesignerSettingsWebApplicationLevelView));
                            foreach (PropertyDescriptor propertyDescriptor in cp4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportBlockedFileTypes in GetCollectionClass.
                        case "Blocked File Types":
                            PropertyDescriptorCollection cq4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportBlockedFileTypesView));
                            foreach (PropertyDescriptor propertyDescriptor in cq4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSelfServiceSiteManagement in GetCollectionClass.
                        case "Self Service Site Management":
                            PropertyDescriptorCollection cr4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSelfServiceSiteManagementView));
                            foreach (PropertyDescriptor propertyDescriptor in cr4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionQuotasAndLocks in GetCollectionClass.
                        case "Site Collection Quotas and Locks":
                            PropertyDescriptorCollection cs4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSiteCollectionQuotasAndLocksView));
                            foreach (PropertyDescriptor propertyDescriptor in cs4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportWebApplicationUseConfirmationAndDeletion in
                        // GetCollectionClass.
                        case "Web Application Use Confirmation and Deletion":
                            PropertyDescriptorCollection ct4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportWebApplicationUseConfirmationAndDeletionView));
                            foreach (PropertyDescriptor propertyDescriptor in ct4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The four inventory reports use types ending in ViewModel rather than
                        // View; this one pairs with ReportListInventory.
                        case "List Inventory":
                            PropertyDescriptorCollection cu4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportListInventoryViewModel));
                            foreach (PropertyDescriptor propertyDescriptor in cu4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportListItemInventory in GetCollectionClass.
                        case "List Item Inventory":
                            PropertyDescriptorCollection cv4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportListItemInventoryViewModel));
                            foreach (PropertyDescriptor propertyDescriptor in cv4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteCollectionInventory in GetCollectionClass.
                        case "Site Collection Inventory":
                            PropertyDescriptorCollection cw4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSiteCollectionInventoryViewModel));
                            foreach (PropertyDescriptor propertyDescriptor in cw4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSiteInventory in GetCollectionClass.
                        case "Site Inventory":
                            PropertyDescriptorCollection cx4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.PolicyReports.ReportSiteInventoryViewModel));
                            foreach (PropertyDescriptor propertyDescriptor in cx4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // The report name and the type name differ: this report reads
                        // ReportSharePointObjectsUserPermView from the AuditReports namespace, and
                        // ReportSharePointObjectsUserPerm in GetCollectionClass.
                        case "Inaccessible Objects":
                            PropertyDescriptorCollection cy4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportSharePointObjectsUserPermView));
                            foreach (PropertyDescriptor propertyDescriptor in cy4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // "User Visits" is backed by ReportUserActivitiesView here and
                        // ReportUserActivities in GetCollectionClass.
                        case "User Visits":
                            PropertyDescriptorCollection cz4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportUserActivitiesView));
                            foreach (PropertyDescriptor propertyDescriptor in cz4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportEffectivePermissionsOfUsers; unlike the other
                        // effective-permission reports, its view comes from the AuditReports
                        // namespace.
                        case "Effective Permissions of Users":
                            PropertyDescriptorCollection da4 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.AuditReports.ReportEffectivePermissionsOfUsersView));
                            foreach (PropertyDescriptor propertyDescriptor in da4)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSearchApplicationManagedProperties in
                        // GetCollectionClass.
                        case "Search Application Managed Properties":
                            PropertyDescriptorCollection cc8 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSearchApplicationManagedPropertiesView));
                            foreach (PropertyDescriptor propertyDescriptor in cc8)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Pairs with ReportSearchApplicationCrawledProperties in
                        // GetCollectionClass.
                        case "Search Application Crawled Properties":
                            PropertyDescriptorCollection cf5 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSearchApplicationCrawledPropertiesView));
                            foreach (PropertyDescriptor propertyDescriptor in cf5)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;

                        // Last case; pairs with ReportSEOProperties. A new report needs a case
                        // here and a matching case in GetCollectionClass.
                        case "SEO Properties":
                            PropertyDescriptorCollection ch5 = TypeDescriptor.GetProperties(typeof(Core.Models.ViewModels.ConfigurationReports.ReportSEOPropertiesView));
                            foreach (PropertyDescriptor propertyDescriptor in ch5)
                            {
                                comboboxFilterList.Add(new ComboboxModel()
                                {
                                    DisplayName = propertyDescriptor.DisplayName,
                                    Name = propertyDescriptor.Name
                                });
                            }
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure leaves comboboxFilterList holding whatever was added before it; the
                // page still loads.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "LoadReportColumns", ex.Message);
            }
        }

        /// <summary>
        /// Method to load the filter options page.
        /// </summary>
        private void Page_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                // The lists and the first extra row are set up only while no filter is applied;
                // when a filter is active the page opens without them.
                if (!_viewResult.IsFilterApplied)
                {
                    // Must run before the column combo box is bound below, because the binding
                    // takes comboboxFilterList as it is at that moment.
                    LoadReportColumns();
                    OperatorComboBox.ItemsSource = operatorList;
                    // Index 0 selects "is equal to", the first entry of operatorList.
                    OperatorComboBox.SelectedIndex = 0;
                    ColumnComboBox.ItemsSource = comboboxFilterList;
                    // Selects the first column; with an empty list there is no selection, and
                    // GetQueryForFilter then fails when it reads Name and returns an empty clause.
                    ColumnComboBox.SelectedIndex = 0;
                    // One extra condition row is shown from the start; it is not counted in
                    // columnCount, so AddColumnFilter_Click still allows 8 more.
                    FilterShowMoreColumns showMoreColumns = new FilterShowMoreColumns(operatorList, comboboxFilterList);
                    MoreColumnsPanel.Children.Insert(MoreColumnsPanel.Children.Count, showMoreColumns);
                    // Focus starts on the OK button.
                    OkButton.Focus();
                }
            }
            catch (Exception ex)
            {
                // Errors while loading are logged, and the page is shown with whatever was set up
                // before the error.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "Page_Loaded", ex.Message);
            }
        }

        /// <summary>
        /// Method to get the column list of the selected report.
        /// </summary>
        /// <param name="fieldValue"></param>
        private void GetCollectionClass(string fieldValue)
        {
            // Sets _viewResult.ColumnNames to the insert column list for the report, taken from a
            // data-model type through GetColumnsForFilter. The switch reads the reportname field;
            // an unknown name leaves ColumnNames untouched.
            try
            {
                switch (reportname)
                {
                    case "Content Alerts":
                        {
                            // Each case names the data-model type whose property names, minus any
                            // "id", become the columns copied into FilterTempTable.
                            GetColumnsForFilter<ReportContentAlerts>();
                            break;
                        }
                    case "Content Databases":
                        {
                            GetColumnsForFilter<ReportContentDatabases>();
                            break;
                        }
                    case "Content Type Utilization":
                        {
                            // Joined report: the columns come from the base table's data-model
                            // type, and FilterOk_Click copies them from that table alone, under
                            // the alias u.
                            GetColumnsForFilter<ReportContentTypeUtilization>();
                            break;
                        }
                    case "File Types":
                        {
                            GetColumnsForFilter<ReportFileTypes>();
                            break;
                        }
                    case "Inactive Users":
                        {
                            GetColumnsForFilter<ReportInactiveUsers>();
                            break;
                        }
                    case "Invited Users - Feature Status":
                        {
                            GetColumnsForFilter<ReportInvitedUsersFeatureStatus>();
                            break;
                        }
                    case "List Activity":
                        {
                            GetColumnsForFilter<ReportListActivity>();
                            break;
                        }
                    case "List Columns":
                        {
                            GetColumnsForFilter<ReportListColumns>();
                            break;
                        }
                    case "List Hits":
                        {
                            GetColumnsForFilter<ReportListHits>();
                            break;
                        }
                    case "List Hits - Monthly Usage":
                        {
                            // Monthly usage report: this list is replaced by the header-based one
                            // in FilterOk_Click, which runs GetHeadersForMonthlyUsageReports after
                            // this method returns.
                            GetColumnsForFilter<ReportListHitsMonthlyUsage>();
                            break;
                        }
                    case "List Item Metadata":
                        {
                            // No data-model type here: the list comes from the grid headers, and
                            // FilterOk_Click builds it that way a second time for this report.
                            GetHeadersForMonthlyUsageReports();
                            break;
                        }
                    case "List Item Summary":
                        {
                            GetColumnsForFilter<ReportListItemSummary>();
                            break;
                        }
                    case "List Summary":
                        {
                            GetColumnsForFilter<ReportListSummary>();
                            break;
                        }
                    case "List Views":
                        {
                            GetColumnsForFilter<ReportListViews>();
                            break;
                        }
                    case "List Visits":
                        {
                            GetColumnsForFilter<ReportListVisits>();
                            break;
                        }
                    case "List Workflow Settings":
                        {
                            // The data-model type here is spelled "Workflow", while the matching
                            // case in LoadReportColumns uses "WorkFlow".
                            GetColumnsForFilter<ReportListWorkflowSettings>();
                            break;
                        }
                    case "List Workflow Status":
                        {
                            GetColumnsForFilter<ReportListWorkflowStatus>();
                            break;
                        }
                    case "Managed Metadata Collection":
                        {
                            GetColumnsForFilter<ReportManagedMetadataCollection>();
                            break;
                        }
                    case "Page Hits":
                        {
                            GetColumnsForFilter<ReportPageHits>();
                            break;
                        }
                    case "Page Hits - Monthly Usage":
                        {
                            // Monthly usage report; this value is overwritten in FilterOk_Click,
                            // like the other monthly cases.
                            GetColumnsForFilter<ReportPageHitsMonthlyUsage>();
                            break;
                        }
                    case "Page Visits":
                        {
                            GetColumnsForFilter<ReportPageVisits>();
                            break;
                        }
                    case "Publishing Pages and Layouts":
                        {
                            GetColumnsForFilter<ReportPublishingPagesAndLayouts>();
                            break;
                        }
                    case "Recycle Bin Summary":
                        {
                            GetColumnsForFilter<ReportRecycleBinSummary>();
                            break;
                        }
                    case "Site Activity":
                        {
                            GetColumnsForFilter<ReportSiteActivity>();
                            break;
                        }
                    case "Site Collection Summary":
                        {
                            GetColumnsForFilter<ReportSiteCollectionSummary>();
                            break;
                        }
                    case "Site Hits Summary":
                        {
                            GetColumnsForFilter<ReportSiteHitsSummary>();
                            break;
                        }
                    case "Site Hits Summary - Monthly Usage":
                        {
                            // Monthly usage report; its ColumnNames is also rebuilt from the
                            // headers afterwards.
                            GetColumnsForFilter<ReportSiteHitsSummaryMonthlyUsage>();
                            break;
                        }
                    case "Site Summary":
                        {
                            GetColumnsForFilter<ReportSiteSummary>();
                            break;
                        }
                    case "Site Usage Summary":
                        {
                            GetColumnsForFilter<ReportSiteUsageSummary>();
                            break;
                        }
                    case "Site Visitors":
                        {
                            GetColumnsForFilter<ReportSiteVisitors>();
                            break;
                        }
                    case "Site Visitors - Monthly Usage":
                        {
                            // Monthly usage report; the header-based list built later is the one
                            // the insert uses.
                            GetColumnsForFilter<ReportSiteVisitorsMonthlyUsage>();
                            break;
                        }
                    case "Stale Documents":
                        {
                            GetColumnsForFilter<ReportStaleDocuments>();
                            break;
                        }
                    case "Stale Lists":
                        {
                            GetColumnsForFilter<ReportStaleLists>();
                            break;
                        }
                    case "Stale Sites":
                        {
                            GetColumnsForFilter<ReportStaleSites>();
                            break;
                        }
                    case "Taxonomy Terms Utilization":
                        {
                            // Joined report: the insert copies only
                            // ReportTaxonomyTermsUtilization's columns; the detail table appears
                            // only in FilterQuery.
                            GetColumnsForFilter<ReportTaxonomyTermsUtilization>();
                            break;
                        }
                    case "Version History":
                        {
                            GetColumnsForFilter<ReportVersionHistory>();
                            break;
                        }
                    case "Web Application Summary":
                        {
                            GetColumnsForFilter<ReportWebApplicationSummary>();
                            break;
                        }
                    case "Web Pages":
                        {
                            GetColumnsForFilter<ReportWebPages>();
                            break;
                        }
                    case "Web Parts Utilization":
                        {
                            GetColumnsForFilter<ReportWebPartsUtilization>();
                            break;
                        }
                    case "Authentication Providers":
                        {
                            GetColumnsForFilter<ReportAuthenticationProviders>();
                            break;
                        }
                    case "Deleted Users in AD":
                        {
                            // Joined report: the deleted-users table's columns are copied, not
                            // those of the site detail table.
                            GetColumnsForFilter<ReportDeletedUsersInAD>();
                            break;
                        }
                    case "Disabled Users in AD":
                        {
                            // Joined report: the disabled-users table's columns are copied, not
                            // those of the site detail table.
                            GetColumnsForFilter<ReportDisabledUsersInAD>();
                            break;
                        }
                    case "Effective Permissions of List Items":
                        {
                            GetColumnsForFilter<ReportEffectivePermissionsOfListItems>();
                            break;
                        }
                    case "Effective Permissions of Lists":
                        {
                            GetColumnsForFilter<ReportEffectivePermissionsOfLists>();
                            break;
                        }
                    case "Effective Permissions of Sites":
                        {
                            GetColumnsForFilter<ReportEffectivePermissionsOfSites>();
                            break;
                        }
                    case "Inheritance Broken but no changes to Permission":
                        {
                            // Named for the report "Inheritance Broken but no changes to
                            // Permission"; the type is ReportSameAsParentPermissions.
                            GetColumnsForFilter<ReportSameAsParentPermissions>();
                            break;
                        }
                    case "Limited Access Permissions":
                        {
                            // Joined report: only ReportLimitedAccessPermissions' columns are
                            // copied into FilterTempTable.
                            GetColumnsForFilter<ReportLimitedAccessPermissions>();
                            break;
                        }
                    case "List Folders Security":
                        {
                            GetColumnsForFilter<ReportListFoldersSecurity>();
                            break;
                        }
                    case "List Item Security":
                        {
                            GetColumnsForFilter<ReportListItemSecurity>();
                            break;
                        }
                    case "List Items with Empty Permission":
                        {
                            GetColumnsForFilter<ReportListItemsWithEmptyPermission>();
                            break;
                        }
                    case "List Items with Unique Permissions":
                        {
                            GetColumnsForFilter<ReportListItemsWithUniquePermissions>();
                            break;
                        }
                    case "List Permissions":
                        {
                            GetColumnsForFilter<ReportListPermissions>();
                            break;
                        }
                    case "Lists with Empty Permission":
                        {
                            GetColumnsForFilter<ReportListsWithEmptyPermission>();
                            break;
                        }
                    case "Lists with Unique Permissions":
                        {
                            GetColumnsForFilter<ReportListsWithUniquePermissions>();
                            break;
                        }
                    case "Site Collection Administrators":
                        {
                            GetColumnsForFilter<ReportSiteCollectionAdministrators>();
                            break;
                        }
                    case "Site Group Settings":
                        {
                            GetColumnsForFilter<ReportSiteGroupSettings>();
                            break;
                        }
                    case "Site Permission Levels":
                        {
                            GetColumnsForFilter<ReportSitePermissionLevels>();
                            break;
                        }
                    case "Site Permissions":
                        {
                            GetColumnsForFilter<ReportSitePermissions>();
                            break;
                        }
                    case "Site Security":
                        {
                            GetColumnsForFilter<ReportSiteSecurity>();
                            break;
                        }
                    case "Sites with Empty Permission":
                        {
                            GetColumnsForFilter<ReportSitesWithEmptyPermission>();
                            break;
                        }
                    case "Sites with Unique Permissions":
                        {
                            GetColumnsForFilter<ReportSitesWithUniquePermissions>();
                            break;
                        }
                    case "Audit Checked-In Items":
                        {
                            GetColumnsForFilter<ReportAuditCheckedInItems>();
                            break;
                        }
                    case "Audit Checked-Out Items":
                        {
                            GetColumnsForFilter<ReportAuditCheckedOutItems>();
                            break;
                        }
                    case "Audit Copied Items":
                        {
                            GetColumnsForFilter<ReportAuditCopiedItems>();
                            break;
                        }
                    case "Audit Custom Events":
                        {
                            GetColumnsForFilter<ReportAuditCustomEvents>();
                            break;
                        }
                    case "Audit Deleted Lists":
                        {
                            GetColumnsForFilter<ReportAuditDeletedLists>();
                            break;
                        }
                    case "Audit Deleted Sites":
                        {
                            GetColumnsForFilter<ReportAuditDeletedSites>();
                            break;
                        }
                    case "Audit Group Member Changes":
                        {
                            GetColumnsForFilter<ReportAuditGroupMemberChanges>();
                            break;
                        }
                    case "Audit Item Actions":
                        {
                            GetColumnsForFilter<ReportAuditItemActions>();
                            break;
                        }
                    case "Audit Log Trimming":
                        {
                            GetColumnsForFilter<ReportAuditLogTrimming>();
                            break;
                        }
                    case "Audit Page Visits":
                        {
                            GetColumnsForFilter<ReportAuditPageVisits>();
                            break;
                        }
                    case "Audit Permission Changes":
                        {
                            GetColumnsForFilter<ReportAuditPermissionChanges>();
                            break;
                        }
                    case "Audit Permission Level Changes":
                        {
                            GetColumnsForFilter<ReportAuditPermissionLevelChanges>();
                            break;
                        }
                    case "Audit Profile Changed":
                        {
                            GetColumnsForFilter<ReportAuditProfileChanged>();
                            break;
                        }
                    case "Audit Renamed Items":
                        {
                            GetColumnsForFilter<ReportAuditRenamedItems>();
                            break;
                        }
                    case "Audit Restored Items":
                        {
                            GetColumnsForFilter<ReportAuditRestoredItems>();
                            break;
                        }
                    case "Audit Search":
                        {
                            GetColumnsForFilter<ReportAuditSearch>();
                            break;
                        }
                    case "Audit Settings Changes":
                        {
                            GetColumnsForFilter<ReportAuditSettingsChanges>();
                            break;
                        }
                    case "Audit Visited Items":
                        {
                            GetColumnsForFilter<ReportAuditVisitedItems>();
                            break;
                        }
                    case "Checked Out Documents (Library Only)":
                        {
                            // The label must match the report name exactly, parentheses included.
                            GetColumnsForFilter<ReportCheckedOutDocumentsLibraryOnly>();
                            break;
                        }
                    case "Farm Features":
                        {
                            GetColumnsForFilter<ReportFarmFeatures>();
                            break;
                        }
                    case "Last Deleted Items":
                        {
                            GetColumnsForFilter<ReportLastDeletedItems>();
                            break;
                        }
                    case "Last Modified Items":
                        {
                            GetColumnsForFilter<ReportLastModifiedItems>();
                            break;
                        }
                    case "Newly Added Items":
                        {
                            GetColumnsForFilter<ReportNewlyAddedItems>();
                            break;
                        }
                    case "Sandboxed Solutions":
                        {
                            GetColumnsForFilter<ReportSandboxedSolutions>();
                            break;
                        }
                    case "Site Collection Features":
                        {
                            GetColumnsForFilter<ReportSiteCollectionFeatures>();
                            break;
                        }
                    case "Site Features":
                        {
                            // Unlike its LoadReportColumns counterpart, this case records no
                            // property types; only the names matter for the column list.
                            GetColumnsForFilter<ReportSiteFeatures>();
                            break;
                        }
                    case "Web Application Features":
                        {
                            GetColumnsForFilter<ReportWebApplicationFeatures>();
                            break;
                        }
                    case "Web Application User Permissions":
                        {
                            GetColumnsForFilter<ReportWebApplicationUserPermissions>();
                            break;
                        }
                    case "Web Part Pages Security":
                        {
                            GetColumnsForFilter<ReportWebPartPagesSecurity>();
                            break;
                        }
                    case "Alternate Access Mappings":
                        {
                            GetColumnsForFilter<ReportAlternateAccessMappings>();
                            break;
                        }
                    case "Alternate Access Mappings - External Resource":
                        {
                            GetColumnsForFilter<ReportAlternateAccessMappingsExternalResource>();
                            break;
                        }
                    case "Data Retrieval Settings":
                        {
                            GetColumnsForFilter<ReportDataRetrievalSettings>();
                            break;
                        }
                    case "List General Settings":
                        {
                            GetColumnsForFilter<ReportListGeneralSettings>();
                            break;
                        }
                    case "List Templates":
                        {
                            GetColumnsForFilter<ReportListTemplates>();
                            break;
                        }
                    case "Managed Paths":
                        {
                            GetColumnsForFilter<ReportManagedPaths>();
                            break;
                        }
                    case "Site Collection Workflow Templates":
                        {
                            GetColumnsForFilter<ReportSiteCollectionWorkflowTemplates>();
                            break;
                        }
                    case "Site Columns":
                        {
                            GetColumnsForFilter<ReportSiteColumns>();
                            break;
                        }
                    case "Site Content Types":
                        {
                            GetColumnsForFilter<ReportSiteContentTypes>();
                            break;
                        }
                    case "Site Settings":
                        {
                            GetColumnsForFilter<ReportSiteSettings>();
                            break;
                        }
                    case "Site Templates":
                        {
                            GetColumnsForFilter<ReportSiteTemplates>();
                            break;
                        }
                    case "Site Workflows":
                        {
                            GetColumnsForFilter<ReportSiteWorkflows>();
                            break;
                        }
                    case "Web Application E-Mail Settings":
                        {
                            GetColumnsForFilter<ReportWebApplicationEmailSettings>();
                            break;
                        }
                    case "Web Application General Settings":
                        {
                            GetColumnsForFilter<ReportWebApplicationGeneralSettings>();
                            break;
                        }
                    case "Web Parts":
                        {
                            // The "Web Parts" configuration report uses ReportConfigWebParts, a
                            // different type from the one behind "Web Parts Utilization".
                            GetColumnsForFilter<ReportConfigWebParts>();
                            break;
                        }
                    case "Regional Settings":
                        {
                            GetColumnsForFilter<ReportRegionalSettings>();
                            break;
                        }
                    case "Resource Throttling Settings":
                        {
                            GetColumnsForFilter<ReportResourceThrottlingSettings>();
                            break;
                        }
                    case "SharePoint Designer Settings - Site Collection Level":
                        {
                            GetColumnsForFilter<ReportSharePointDesignerSettingsSiteCollectionLevel>();
                            break;
                        }
                    case "SharePoint Designer Settings - Web Application Level":
                        {
                            GetColumnsForFilter<ReportSharePointDesignerSettingsWebApplicationLevel>();
                            break;
                        }
                    case "Blocked File Types":
                        {
                            GetColumnsForFilter<ReportBlockedFileTypes>();
                            break;
                        }
                    case "Self Service Site Management":
                        {
                            GetColumnsForFilter<ReportSelfServiceSiteManagement>();
                            break;
                        }
                    case "Site Collection Quotas and Locks":
                        {
                            GetColumnsForFilter<ReportSiteCollectionQuotasAndLocks>();
                            break;
                        }
                    case "Web Application Use Confirmation and Deletion":
                        {
                            GetColumnsForFilter<ReportWebApplicationUseConfirmationAndDeletion>();
                            break;
                        }
                    case "List Inventory":
                        {
                            // The inventory data-model types have no ViewModel suffix, unlike
                            // their counterparts in LoadReportColumns.
                            GetColumnsForFilter<ReportListInventory>();
                            break;
                        }
                    case "List Item Inventory":
                        {
                            GetColumnsForFilter<ReportListItemInventory>();
                            break;
                        }
                    case "Site Collection Inventory":
                        {
                            GetColumnsForFilter<ReportSiteCollectionInventory>();
                            break;
                        }
                    case "Site Inventory":
                        {
                            GetColumnsForFilter<ReportSiteInventory>();
                            break;
                        }
                    case "Inaccessible Objects":
                        {
                            // "Inaccessible Objects" is backed by ReportSharePointObjectsUserPerm.
                            GetColumnsForFilter<ReportSharePointObjectsUserPerm>();
                            break;
                        }
                    case "User Visits":
                        {
                            // "User Visits" is backed by ReportUserActivities.
                            GetColumnsForFilter<ReportUserActivities>();
                            break;
                        }
                    case "Effective Permissions of Users":
                        {
                            GetColumnsForFilter<ReportEffectivePermissionsOfUsers>();
                            break;
                        }
                    case "Search Application Managed Properties":
                        {
                            GetColumnsForFilter<ReportSearchApplicationManagedProperties>();
                            break;
                        }
                    case "Search Application Crawled Properties":
                        {
                            GetColumnsForFilter<ReportSearchApplicationCrawledProperties>();
                            break;
                        }
                    case "SEO Properties":
                        {
                            // Last case; a report missing from this switch keeps the ColumnNames
                            // value it had before the call.
                            GetColumnsForFilter<ReportSEOProperties>();
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                // Logged under this method's name; FilterOk_Click also wraps the call in its own
                // try.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "GetCollectionClass", ex.Message);
            }
        }

        /// <summary>
        /// Method when combo column selection gets changed.
        /// </summary>
        private void ColumnComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {

        }

        /// <summary>
        /// Method to open or close the drop-down of the clicked combo box.
        /// </summary>
        private async void ContentPresenter_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The toggle is queued on the dispatcher rather than run inline, so it runs after the
            // current mouse event has finished; awaiting the operation resumes this handler once
            // it has run.
            await Dispatcher.BeginInvoke(new Action(delegate ()
            {
                try
                {
                    // Reacts only to a Border inside a ComboBox's template; a click from any other
                    // source is ignored.
                    if (sender is Border && ((Border)sender).TemplatedParent is ComboBox)
                    {
                        // TemplatedParent is the ComboBox whose template holds this Border.
                        var combo = (ComboBox)((Border)sender).TemplatedParent;
                        // Clicking the same area again closes an open drop-down, so the border
                        // works as an open/close toggle.
                        if (combo.IsDropDownOpen)
                        {
                            combo.IsDropDownOpen = false;
                        }
                        else
                        {
                            combo.IsDropDownOpen = true;
                        }

                    }
                }
                catch (Exception ex)
                {
                    // Logged under a name spelled differently from this handler's name.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "contentPresentor_MouseLeftButtonDown", ex.Message);
                }
            }));
        }

        /// <summary>
        /// method to get the headers for monthly usage reports.
        /// </summary>
        private void GetHeadersForMonthlyUsageReports()
        {
            // Builds ColumnNames from the result grid's current column headers, in display order,
            // and always puts [jobId] first so the inserted rows keep their job id.
            try
            {
                // Starts fresh on each call, so repeated calls give the same string instead of
                // adding to an old one.
                _viewResult.ColumnNames = "[jobId],";
                foreach (GridViewColumn gdc in _viewResult.ReportGridView.Columns)
                {
                    // Example: headers Site and Jan give "[jobId],[Site],[Jan]," before the
                    // trailing comma is removed.
                    _viewResult.ColumnNames = _viewResult.ColumnNames + "[" + gdc.Header.ToString() + "],";
                }
                // Removes only the trailing comma, leaving "[jobId],[Site],[Jan]"; with no grid
                // columns the result is "[jobId]".
                _viewResult.ColumnNames = _viewResult.ColumnNames.TrimEnd(',');
            }
            catch (Exception ex)
            {
                // A header whose ToString throws (a null header, for example) ends the loop;
                // ColumnNames keeps the columns added so far, with the trailing comma still on.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "GetHeadersForMonthlyUsageReports", ex.Message);
            }
        }

        /// <summary>
        /// Method to get the columns from database for filter.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        private void GetColumnsForFilter<T>()
        {
            try
            {
                // Cleared first, so the list reflects only type T even if another report set it
                // earlier.
                _viewResult.ColumnNames = "";

                // Uses the component model's view of T's properties, the same mechanism
                // LoadReportColumns uses for the view types.
                PropertyDescriptorCollection propertyDescriptor = TypeDescriptor.GetProperties(typeof(T));

                foreach (PropertyDescriptor prop in propertyDescriptor)
                {
                    // The comparison ignores case, so properties named Id, ID or id are all left
                    // out of the insert and select lists.
                    if (prop.Name.ToLower() != "id")
                    {
                        // Each name is wrapped in brackets and followed by " ,"; with properties
                        // Id, URL and Title the string grows to "[URL] ,[Title] ,".
                        _viewResult.ColumnNames = _viewResult.ColumnNames + "[" + prop.Name + "] ,";
                    }
                }
                // TrimEnd removes only the last comma, so "[URL] ,[Title] ," becomes "[URL]
                // ,[Title] " and the space before it stays, which SQL accepts.
                _viewResult.ColumnNames = _viewResult.ColumnNames.TrimEnd(',');
            }
            catch (Exception ex)
            {
                // On failure ColumnNames keeps whatever was built, and the later insert uses it as
                // it is.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "GetColumnsForFilter", ex.Message);
            }
        }

        /// <summary>
        /// Method to clear the filter options.
        /// </summary>
        private async void ClearFilter_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                // Points the grid back at the report's own table; FilterTempTable is left as it
                // is.
                await _viewResult.LoadGridData(_viewResult.tableName);
                _viewResult.resultViewGrid.Visibility = Visibility.Visible;
                // Clears the stored query, like the all-records mode of the OK button.
                _viewResult.FilterQuery = "";
                // Lets the result view open the filter dialog again.
                _viewResult.canOpenFilter = true;
                // With the flag false, the next time the page loads it fills its lists and adds
                // the first extra row again.
                _viewResult.IsFilterApplied = false;
                // Closes without setting DialogResult, so a caller waiting on ShowDialog gets
                // false here, unlike after OK or Cancel.
                filterWindow.Close();
                // The page object is still alive after its window closes, so the button can still
                // be hidden.
                ClearFilterButton.Visibility = Visibility.Hidden;
            }
            catch (Exception ex)
            {
                // If the reload throws, the steps after it are skipped: the filter flags stay as
                // they were and the window remains open.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("FilterOptions", "ClearFilter_Click", ex.Message);
            }
        }

        /// <summary>
        /// Nothing happens when a mode is checked; FilterOk_Click reads AllRecordsRadioButton and
        /// FilterRadioButton when OK is clicked.
        /// </summary>
        private void FilterModeRadioButton_Checked(object sender, RoutedEventArgs e)
        {
        }
    }
}
