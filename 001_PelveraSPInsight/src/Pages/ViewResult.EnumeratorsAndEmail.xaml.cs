/*
 * Loads and shows a detail grid when a row is picked in a result report, and handles the e-mail
 * and back buttons of the same page. On a selection change the handler branches on
 * currentReportName. For each of five report names it reads the rows for resultJobId from a
 * SharePointContext, in most cases also matching a key taken from the selected row. It then
 * rebuilds the detail columns from the view type's properties, binds the rows to SiteInventory,
 * and adds two RootGrid rows for the details panel. Any other report name removes those extra rows
 * again. The e-mail button makes sure export settings exist, offering the mail server dialog if
 * they don't, before opening SendMail.
 */
#region Using Directives
using System;
using System.Data;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Collections.Generic;
using Pelvera.SPInsight.Dialogs;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Models;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.ViewModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.DataModels.SecurityReports;
using Pelvera.SPInsight.Core.Models.ViewModels.UsageReports;
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System.Linq;
#endregion //Using Directives

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        #region Event Handlers

        /// <summary>
        /// Event hander to view details of any row/level
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void InventoryListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Every failure in the handler, such as a database, binding or layout error, is caught
            // below and only written to the log, so the page stays as it was when the error
            // happened.
            try
            {
                // A new connection string is fetched on every selection change, and each branch
                // opens its own context on it and disposes it through its using block.
                DBConnectionString conString = new DBConnectionString();
                string ConnectionString = conString.GetConnectionString();

                // Branches are chosen by exact, case-sensitive comparison of the report name, so a
                // name that matches none of the five falls through to the final else, which
                // collapses the details rows.
                if (this.currentReportName == "Deleted Users in AD")
                {
                    // SelectedItem is null when the selection is cleared and the cast yields null
                    // for items that are not DataRowView; in both cases this branch leaves the
                    // page unchanged.
                    System.Data.DataRowView rowView = this.reportListView.SelectedItem as System.Data.DataRowView;
                    if (rowView != null)
                    {
                        #region Deleted Users in AD Enumerator
                        using (SharePointContext _SPObj = new SharePointContext(ConnectionString))
                        {
                            // AsEnumerable makes the where clause run in memory over each row read
                            // from the source. This branch filters on jobId alone, and the
                            // selected row is used only for the page title.
                            var retSite = from m in _SPObj.ReportDeletedSiteDetails.AsEnumerable()
                                          where
                                                (
                                                    m.jobId == resultJobId
                                                )
                                          select new ReportDeletedSiteDetailsView(m);

                            // ToList runs the lazy query now, while the context is still open,
                            // because the context is disposed at the end of the using block.
                            List<ReportDeletedSiteDetailsView> lists = retSite.ToList();

                            // Each public property of the view type becomes one column, in the
                            // order the descriptor collection returns them, and the header uses
                            // the property's DisplayName.
                            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(ReportDeletedSiteDetailsView));
                            // Clearing first keeps columns from an earlier selection or another
                            // report type from piling up.
                            InventoryListDetails.Columns.Clear();
                            foreach (PropertyDescriptor property in properties)
                            {
                                System.Windows.Controls.GridViewColumn gridViewColumn = new System.Windows.Controls.GridViewColumn();
                                // In this branch it is the splitter's Width that is set to NaN
                                // (automatic) on each pass, and the column keeps its default
                                // width.
                                Gridsplitter.Width = double.NaN;
                                // The cell text of each row is bound by property name to the view
                                // object in that row.
                                gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding(property.Name);
                                GridViewColumnHeaderSort.SetPropertyName(gridViewColumn, property.Name);
                                gridViewColumn.Header = property.DisplayName;
                                InventoryListDetails.Columns.Add(gridViewColumn);
                            }

                            // With no matching rows, a single placeholder row holds only the URL
                            // text, so the grid shows a message instead of staying empty; its
                            // other properties keep their defaults.
                            if (lists.Count() <= 0)
                            {
                                ReportDeletedSiteDetailsView newRecord = new ReportDeletedSiteDetailsView();
                                newRecord.URL = "No permissions found in this scope";
                                lists.Add(newRecord);
                            }

                            // Assigning a new list replaces whatever details were shown for the
                            // previous selection.
                            SiteInventory.ItemsSource = lists;

                        }  // End of Deleted Users in AD Enumerator
                        #endregion

                        // The guard adds the two detail rows only once, so repeated selections
                        // don't keep growing the grid. It assumes RootGrid starts with exactly one
                        // row, so that inserting at 1 and then 2 gives rows 0, 1 and 2.
                        if (RootGrid.RowDefinitions.Count <= 1)
                        {
                            RowDefinition redRow1 = new RowDefinition();
                            // Auto sizes this row to its content, so the number 2 has no effect.
                            redRow1.Height = new GridLength(2, GridUnitType.Auto);

                            RowDefinition greenRow2 = new RowDefinition();
                            // A star row gets a share of the leftover height in proportion to 50
                            // against any other star rows.
                            greenRow2.Height = new GridLength(50, GridUnitType.Star);

                            RootGrid.RowDefinitions.Insert(1, redRow1);
                            RootGrid.RowDefinitions.Insert(2, greenRow2);
                        }

                        // The title is taken from the selected row's second column (index 1).
                        PageTitle.Text = rowView.Row.ItemArray[1].ToString();
                        // Showing the header, splitter and grid reveals the details panel inside
                        // the rows added above.
                        DetailsHeader.Visibility = Visibility.Visible;
                        Gridsplitter.Visibility = Visibility.Visible;
                        SiteInventory.Visibility = Visibility.Visible;
                    }
                }
                else if (this.currentReportName == "Limited Access Permissions")
                {
                    System.Data.DataRowView rowView = this.reportListView.SelectedItem as System.Data.DataRowView;
                    if (rowView != null)
                    {
                        #region Limited Access Permissions Enumerator
                        using (SharePointContext _SPObj = new SharePointContext(ConnectionString))
                        {
                            // Matches rows of this job whose Login_Name equals column 1 of the
                            // selected row; the ToString call is repeated for each row checked.
                            var retSite = from m in _SPObj.ReportLimitedSiteDetails.AsEnumerable()
                                          where
                                                (
                                                    m.jobId == resultJobId && m.Login_Name == rowView.Row.ItemArray[1].ToString()
                                                )
                                          select new ReportLimitedSiteDetailsView(m);

                            List<ReportLimitedSiteDetailsView> lists = retSite.ToList();

                            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(ReportLimitedSiteDetailsView));
                            InventoryListDetails.Columns.Clear();
                            foreach (PropertyDescriptor property in properties)
                            {
                                System.Windows.Controls.GridViewColumn gridViewColumn = new System.Windows.Controls.GridViewColumn();
                                // NaN width sizes the column to its content.
                                gridViewColumn.Width = double.NaN;
                                gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding(property.Name);
                                GridViewColumnHeaderSort.SetPropertyName(gridViewColumn, property.Name);
                                gridViewColumn.Header = property.DisplayName;
                                InventoryListDetails.Columns.Add(gridViewColumn);
                            }

                            if (lists.Count() <= 0)
                            {
                                ReportLimitedSiteDetailsView newRecord = new ReportLimitedSiteDetailsView();
                                newRecord.URL = "No permissions found in this scope";
                                lists.Add(newRecord);
                            }

                            SiteInventory.ItemsSource = lists;

                            if (RootGrid.RowDefinitions.Count <= 1)
                            {
                                RowDefinition redRow1 = new RowDefinition();
                                redRow1.Height = new GridLength(2, GridUnitType.Auto);

                                RowDefinition greenRow2 = new RowDefinition();
                                greenRow2.Height = new GridLength(50, GridUnitType.Star);

                                RootGrid.RowDefinitions.Insert(1, redRow1);
                                RootGrid.RowDefinitions.Insert(2, greenRow2);
                            }

                            PageTitle.Text = rowView.Row.ItemArray[1].ToString();
                            DetailsHeader.Visibility = Visibility.Visible;
                            Gridsplitter.Visibility = Visibility.Visible;
                            SiteInventory.Visibility = Visibility.Visible;

                        }  // End of Limited Access Permissions Enumerator
                        #endregion
                    }
                }
                else if (this.currentReportName == "Content Type Utilization")
                {
                    System.Data.DataRowView rowView = this.reportListView.SelectedItem as System.Data.DataRowView;
                    if (rowView != null)
                    {
                        #region Content Type Utilizations Enumerator
                        using (SharePointContext _SPObj = new SharePointContext(ConnectionString))
                        {
                            // The content type is matched on column 2 of the selected row, while
                            // the title below still uses column 1.
                            var retSite = from m in _SPObj.ReportSiteContentDetails.AsEnumerable()
                                          where
                                                (
                                                    m.jobId == resultJobId && m.Content_Type_ID == rowView.Row.ItemArray[2].ToString()
                                                )
                                          select new ReportSiteContentDetailsView(m);

                            List<ReportSiteContentDetailsView> lists = retSite.ToList();

                            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(ReportSiteContentDetailsView));
                            InventoryListDetails.Columns.Clear();
                            foreach (PropertyDescriptor property in properties)
                            {
                                System.Windows.Controls.GridViewColumn gridViewColumn = new System.Windows.Controls.GridViewColumn();
                                gridViewColumn.Width = double.NaN;
                                gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding(property.Name);
                                GridViewColumnHeaderSort.SetPropertyName(gridViewColumn, property.Name);
                                gridViewColumn.Header = property.DisplayName;
                                InventoryListDetails.Columns.Add(gridViewColumn);
                            }

                            if (lists.Count() <= 0)
                            {
                                ReportSiteContentDetailsView newRecord = new ReportSiteContentDetailsView();
                                // The empty-result text differs from the other branches because
                                // the rows here are lists that use a content type.
                                newRecord.URL = "No list uses the selected content type";
                                lists.Add(newRecord);
                            }

                            SiteInventory.ItemsSource = lists;

                            if (RootGrid.RowDefinitions.Count <= 1)
                            {
                                RowDefinition redRow1 = new RowDefinition();
                                redRow1.Height = new GridLength(2, GridUnitType.Auto);

                                RowDefinition greenRow2 = new RowDefinition();
                                greenRow2.Height = new GridLength(50, GridUnitType.Star);

                                RootGrid.RowDefinitions.Insert(1, redRow1);
                                RootGrid.RowDefinitions.Insert(2, greenRow2);
                            }

                            PageTitle.Text = rowView.Row.ItemArray[1].ToString();
                            DetailsHeader.Visibility = Visibility.Visible;
                            Gridsplitter.Visibility = Visibility.Visible;
                            SiteInventory.Visibility = Visibility.Visible;

                        }   // End of Content Type Utilization Enumerator
                        #endregion
                    }

                }
                else if (this.currentReportName == "Taxonomy Terms Utilization")
                {
                    System.Data.DataRowView rowView = this.reportListView.SelectedItem as System.Data.DataRowView;
                    if (rowView != null)
                    {
                        #region Taxonomy Terms Utilizations Enumerator
                        using (SharePointContext _SPObj = new SharePointContext(ConnectionString))
                        {
                            // The term is matched on column 3 of the selected row, and the title
                            // below comes from column 2.
                            var retSite = from m in _SPObj.ReportTaxonomyTermsDetails.AsEnumerable()
                                          where
                                                (
                                                    m.jobId == resultJobId && m.Term_ID == rowView.Row.ItemArray[3].ToString()
                                                )
                                          select new ReportTaxonomyTermsDetailsView(m);

                            List<ReportTaxonomyTermsDetailsView> lists = retSite.ToList();

                            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(ReportTaxonomyTermsDetailsView));
                            InventoryListDetails.Columns.Clear();
                            foreach (PropertyDescriptor property in properties)
                            {
                                System.Windows.Controls.GridViewColumn gridViewColumn = new System.Windows.Controls.GridViewColumn();
                                gridViewColumn.Width = double.NaN;
                                gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding(property.Name);
                                GridViewColumnHeaderSort.SetPropertyName(gridViewColumn, property.Name);
                                gridViewColumn.Header = property.DisplayName;
                                InventoryListDetails.Columns.Add(gridViewColumn);
                            }

                            if (lists.Count() <= 0)
                            {
                                ReportTaxonomyTermsDetailsView newRecord = new ReportTaxonomyTermsDetailsView();
                                // The placeholder text is the same as in the permission reports,
                                // although these rows are term details.
                                newRecord.URL = "No permissions found in this scope";
                                lists.Add(newRecord);
                            }

                            SiteInventory.ItemsSource = lists;

                            if (RootGrid.RowDefinitions.Count <= 1)
                            {
                                RowDefinition redRow1 = new RowDefinition();
                                redRow1.Height = new GridLength(2, GridUnitType.Auto);

                                RowDefinition greenRow2 = new RowDefinition();
                                greenRow2.Height = new GridLength(50, GridUnitType.Star);

                                RootGrid.RowDefinitions.Insert(1, redRow1);
                                RootGrid.RowDefinitions.Insert(2, greenRow2);
                            }

                            PageTitle.Text = rowView.Row.ItemArray[2].ToString();
                            DetailsHeader.Visibility = Visibility.Visible;
                            Gridsplitter.Visibility = Visibility.Visible;
                            SiteInventory.Visibility = Visibility.Visible;

                        }   // End of Taxonomy Terms Utilizations Enumerator
                        #endregion
                    }
                }
                else if (this.currentReportName == "Disabled Users in AD")
                {
                    System.Data.DataRowView rowView = this.reportListView.SelectedItem as System.Data.DataRowView;
                    if (rowView != null)
                    {
                        #region Disabled Users in AD Enumerator
                        using (SharePointContext _SPObj = new SharePointContext(ConnectionString))
                        {
                            // Matched on Login_Name from column 1, the same key as the Limited
                            // Access Permissions branch.
                            var retSite = from m in _SPObj.ReportDisabledSiteDetails.AsEnumerable()
                                          where
                                                (
                                                    m.jobId == resultJobId && m.Login_Name == rowView.Row.ItemArray[1].ToString()
                                                )
                                          select new ReportDisabledSiteDetailsView(m);

                            List<ReportDisabledSiteDetailsView> lists = retSite.ToList();

                            PropertyDescriptorCollection properties = TypeDescriptor.GetProperties(typeof(ReportDisabledSiteDetailsView));
                            InventoryListDetails.Columns.Clear();
                            foreach (PropertyDescriptor property in properties)
                            {
                                System.Windows.Controls.GridViewColumn gridViewColumn = new System.Windows.Controls.GridViewColumn();
                                gridViewColumn.Width = double.NaN;
                                gridViewColumn.DisplayMemberBinding = new System.Windows.Data.Binding(property.Name);
                                GridViewColumnHeaderSort.SetPropertyName(gridViewColumn, property.Name);
                                gridViewColumn.Header = property.DisplayName;
                                InventoryListDetails.Columns.Add(gridViewColumn);
                            }

                            if (lists.Count() <= 0)
                            {
                                ReportDisabledSiteDetailsView newRecord = new ReportDisabledSiteDetailsView();
                                newRecord.URL = "No permissions found in this scope";
                                lists.Add(newRecord);
                            }

                            SiteInventory.ItemsSource = lists;

                            if (RootGrid.RowDefinitions.Count <= 1)
                            {
                                RowDefinition redRow1 = new RowDefinition();
                                redRow1.Height = new GridLength(2, GridUnitType.Auto);

                                RowDefinition greenRow2 = new RowDefinition();
                                greenRow2.Height = new GridLength(50, GridUnitType.Star);

                                RootGrid.RowDefinitions.Insert(1, redRow1);
                                RootGrid.RowDefinitions.Insert(2, greenRow2);
                            }

                            PageTitle.Text = rowView.Row.ItemArray[1].ToString();
                            DetailsHeader.Visibility = Visibility.Visible;
                            Gridsplitter.Visibility = Visibility.Visible;
                            SiteInventory.Visibility = Visibility.Visible;

                        }   // End of Disabled Users in AD Enumerator
                        #endregion
                    }
                }
                else
                {
                    // For other reports the details layout is undone. Rows are walked from the
                    // last down to index 0 and each one above 0 is removed, so with 3 rows it
                    // removes index 2, then index 1, and leaves row 0. Walking downward means a
                    // removal never shifts a row that has not yet been visited. The header,
                    // splitter and grid visibility are not changed here.
                    if (RootGrid.RowDefinitions.Count > 1)
                    {
                        for (int index = RootGrid.RowDefinitions.Count - 1; index >= 0; index--)
                        {
                            if (index != 0)
                            {
                                RootGrid.RowDefinitions.Remove(RootGrid.RowDefinitions[index]);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged, and the stack trace is dropped.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "InventoryListView_SelectionChanged", ex.Message);
            }
        }
        #endregion

        #region Non Event Methods
        /// <summary>
        /// To retrieve the e-mail details from the export settings
        /// </summary>
        /// <param name="emailServer"></param>
        /// <param name="emailAddress"></param>
        private bool RetrieveEmailSettings(ref string emailServer, ref string emailAddress)
        {
            // Returns true and fills both ref values when export settings can be loaded. On false
            // the values passed in are left as they were.
            bool retValue = false;
            try
            {
                string configFolder = TaskManagerBase.ConfigFolderPath;

                // A null result is what tells this method that no export settings are available.
                ExportSettings exportSettings = ExportSettings.CreateInstance(false);

                if (exportSettings != null)
                {
                    // The server and address come from the nested exportSettings object, not from
                    // the outer instance itself.
                    emailServer = exportSettings.exportSettings.EmailServer;
                    emailAddress = exportSettings.exportSettings.EmailAddress;
                    retValue = true;
                }
            }
            catch (Exception)
            {
                // Any exception while loading settings is turned into a false result, and nothing
                // is logged.
                retValue = false;
            }

            return retValue;
        }
        #endregion

        /// <summary>
        /// Opens the send-mail dialog for the current report and job. It first prompts for mail
        /// server settings when none can be loaded.
        /// </summary>
        private void emailButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A null result means no settings are stored yet, so the modal settings dialog is
                // shown first.
                ExportSettings exportSettings = ExportSettings.CreateInstance(false);
                if (exportSettings == null)
                {
                    // If the main window is not a Home, Owner is set to null and the dialog opens
                    // without an owner.
                    Home parentwindow = Application.Current.MainWindow as Home;
                    MailServerSettings msWnd = new MailServerSettings();
                    msWnd.Owner = parentwindow;
                    msWnd.Activate();
                    msWnd.ShowDialog();
                }

                // Settings are read again so that values saved in the dialog above are used. If
                // they are still null, for example when that dialog was closed without saving, no
                // mail window opens.
                exportSettings = ExportSettings.CreateInstance(false);
                if (exportSettings != null)
                {
                    // The mail dialog gets the report name, the job id and this page, and it runs
                    // modally until it is closed.
                    SendMail snWnd = new SendMail(currentReportName, resultJobId, this);
                    Home parentwindow = Application.Current.MainWindow as Home;
                    snWnd.Owner = parentwindow;
                    snWnd.Activate();
                    snWnd.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                // Failures in either dialog are only logged, and the user gets no message here.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "emailButton_Click", ex.Message);
            }
        }

        private void btCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // GoBack throws when there is no back entry, and NavigationService is null when
                // the page is not hosted in a navigator; both errors end up in the catch below and
                // are logged.
                this.NavigationService.GoBack();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btCancel_Click", ex.Message);
            }
        }
    }
}
