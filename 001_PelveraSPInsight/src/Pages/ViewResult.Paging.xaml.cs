using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml.Linq;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;
using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ViewResult.xaml
    /// </summary>
    public partial class ViewResult : Page
    {
        internal void CancelRequest(int _jobId)
        {
            try
            {
                DBConnectionString objDbConnectionString = new DBConnectionString();
                string str = objDbConnectionString.GetConnectionString();

                int CancelJobId = _jobId;
                if (CancelJobId == 0)
                {
                    using (SharePointContext context = new SharePointContext(str))
                    {
                        CancelJobId = (from m in context.Jobs where (m.JobName == currentReportName) 
                                                                    && (m.URL == objModelReportProperties.Url)
                                                              orderby m.uniqueId descending
                                                                       select m.uniqueId).FirstOrDefault();
                    }
                    using (SharePointContext context = new SharePointContext(str))
                    {
                        Job job = new Job();
                        job = context.Jobs.ToList().Find(m => m.uniqueId == CancelJobId);
                        job.Status = TaskStatus.Cancelled;
                        context.SaveChanges();
                    }
                }
                SendMessage(CancelJobId);
            }
            catch (Exception ecx)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CancelRequest", ecx.Message);
            }
        }

        public void SendMessage(int jobId)
        {
            try
            {
                DBConnectionString objDbConnectionString = new DBConnectionString();
                string str = objDbConnectionString.GetConnectionString();
                XElement AgentMessage = new XElement("AgentMessage",
                                       new XElement("Job", new XAttribute("Name", "")),
                                                            new XElement("CancelJobId", jobId),
                                                    new XElement("ReportCancel", "True"));
                var Job = AgentMessage.Elements("Job").First();
                Job.Attribute("Name").Value = "Get-Cancel";

                XDocument xdoc = new XDocument();
                xdoc.Add(AgentMessage);
                Stream xmlstream = new MemoryStream();
                xdoc.Save(xmlstream);
                string sTest = new StreamReader(xmlstream).ReadToEnd();
                xmlstream.Position = 0;
                Binding binding = new Binding();

                string agentserverName = "";
                string port = "";
                using (SharePointContext cnt_Farm = new SharePointContext(str))
                {
                    ProvisionAgent farmAgents;

                    string url = objModelReportProperties.Url;
                    var psc = cnt_Farm.ProvisionSiteCollections.AsNoTracking().Where(m =>
                                                    m.Url.ToUpper() == url.ToUpper() || url.ToUpper().StartsWith(m.Url.ToUpper())).AsEnumerable();
                    if (psc.Count() > 0)
                    {
                        farmAgents = psc.FirstOrDefault().WebApplication.Farm.ProvisionAgents.FirstOrDefault();

                        agentserverName = farmAgents.ServerName;
                        port = farmAgents.Port;
                    }                    
                }
                if (agentserverName !=  "" && port != "")
                {
                binding.CreateProxy(agentserverName, port).ProcessMessage(xmlstream);
                }
            }
            catch (Exception gpx)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "SendMessage", gpx.Message);
            }
        }

        private void btCancel_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Escape)
                {
                    CancelRequest(0);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btCancel_KeyDown", ex.Message);
            }
        }

        /// <summary>
        /// Scroll on mouse wheel
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void proerapshow_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            ScrollViewer scrollViewer = (ScrollViewer)sender;

            scrollViewer.ScrollToVerticalOffset(scrollViewer.VerticalOffset - e.Delta);
            e.Handled = true;
        }

        private void ReCreteReport(object sender, RoutedEventArgs e)
        {
            ReCreateReport();
        }

        /// <summary>
        /// The new report button opens the report options to create the report.
        /// </summary>
        private void btnNewReport_Click(object sender, RoutedEventArgs e)
        {
            ReCreateReport();
        }

        public void ReCreateReport()
        {
            if (viewDesign != null)
            {
                Home homeWindow = Application.Current.MainWindow as Home;

                ColumnDefinition coltreemenu = new ColumnDefinition();
                coltreemenu.Width = new GridLength(100, GridUnitType.Auto);
                homeWindow.contextPage.contextGrid.ColumnDefinitions[0].Width = new GridLength(30, GridUnitType.Auto);
                homeWindow.contextPage.statusPanel.Visibility = System.Windows.Visibility.Visible;
                btnFullScreen.Visibility = System.Windows.Visibility.Visible;
                btnNormalView.Visibility = System.Windows.Visibility.Hidden;
                if (viewDesign.reportOptions != null)
                {
                    viewDesign.taskSettings.ScheduleSettings.HasPasswordChanged = false;
                    viewDesign.isPublish = false;
                    viewDesign.reportOptions.cwd = false;
                    viewDesign.contentFrame.Navigate(viewDesign.reportOptions);
                    viewDesign.reportOptions.btnApplySchedules.IsChecked = false;

                    if (!viewDesign.reportOptions.btnApplySchedules.IsChecked == true)
                    {
                        viewDesign.reportOptions.checkBoxCreateExcel.IsChecked = false;
                        viewDesign.reportOptions.chkMail.IsChecked = false;
                        viewDesign.reportOptions.checkBoxToSharePoint.IsChecked = false;
                        viewDesign.reportOptions.groupBoxFileShare.IsEnabled = false;
                        viewDesign.reportOptions.sendEmail.IsEnabled = false;
                        viewDesign.reportOptions.groupBoxSharePointSite.IsEnabled = false;
                    }

                }
                else
                {
                    viewDesign.isPublish = false;
                    viewDesign.reportOptions = new ReportOptions(viewDesign._reportProperties, viewDesign.taskSettings, rpType, false, false);
                    viewDesign.contentFrame.Navigate(viewDesign.reportOptions);
                }
            }
        }

        /// <summary>
        /// Publish the report locally.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void publishButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Publish publishLocal = new Publish(currentReportName, resultJobId, this);
                publishLocal.Owner = ownerHome;
                publishLocal.Activate();
                publishLocal.ShowDialog();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "publishButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Btn first page click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnFirstPageClick(object sender, RoutedEventArgs e)
        {
            try
            {
                CustomPage(1);
                reportListView.Items.Refresh();
                System.Threading.Tasks.Task.Run(async () =>
                {
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btnFirstPageClick", ex.Message);
            }
        }

        private void ShowNoReportFound()
        {
            var routedEvent = Keyboard.KeyDownEvent; // Event to send
            reportSearchBox.RaiseEvent(new KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(reportSearchBox), 0, Key.Enter) { RoutedEvent = routedEvent });
        }

        /// <summary>
        /// Btn last page click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnLastPageClick(object sender, RoutedEventArgs e)
        {
            try
            {
                CustomPage(4);
                reportListView.Items.Refresh();
                System.Threading.Tasks.Task.Run(async () =>
                {
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btnLastPageClick", ex.Message);
            }
        }

        /// <summary>
        /// Btn previous page click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnPreviousPageClick(object sender, RoutedEventArgs e)
        {
            try
            {
                CustomPage(3);
                reportListView.Items.Refresh();
                System.Threading.Tasks.Task.Run(async () =>
                {
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btnPreviousPageClick", ex.Message);
            }
        }

        /// <summary>
        /// BTN Next page click
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btNextPageClick(object sender, RoutedEventArgs e)
        {
            try
            {
                CustomPage(2);
                reportListView.Items.Refresh();
                System.Threading.Tasks.Task.Run(async () =>
                {
                });
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "btNextPageClick", ex.Message);
            }
        }

        /// <summary>
        /// Custom page 
        /// </summary>
        /// <param name="pageLoad"></param>
        private void CustomPage(int pageLoad)
        {
            Int32 limit = rowsPerPage;
            int startRow = 0;
            int endrow = 0;
            switch (pageLoad)
            {
                // next page
                case 2:
                    try
                    {
                        startRow = 0;
                        endrow = 0;

                        //// set start and end row
                        startRow = currentPage * limit;
                        startRow = firstRowId + startRow;
                        endrow = (startRow + limit) - 1;

                        string sqlConnectionString = resultConnectionString.GetConnectionString();
                        //if current start row is lesser than the totals count
                        if (startRow <= firstRowId + totalRows - 1)
                        {
                            //// copy the ressult to the data table
                            DataTable dtbl = new DataTable();
                            SqlConnection conn = new SqlConnection(sqlConnectionString);
                            SqlCommand cmd = new SqlCommand("select * from " + selectedTable + " where id between @startRow and @endRow and jobId = @jobId ", conn);
                            cmd.Parameters.AddWithValue("@startRow", startRow);
                            cmd.Parameters.AddWithValue("@endRow", endrow);
                            cmd.Parameters.AddWithValue("@jobId", resultJobId);
                            SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                            adapter.Fill(dtbl);
                            currentPage = currentPage + 1;

                            //// bind the data to the grid
                            reportListView.ItemsSource = dtbl.DefaultView;
                            //// Dispose the data table
                            dtbl.Dispose();
                            //// increment the counter
                            firstShownRow += Convert.ToInt32(rowsPerPage);

                            //// if total count <= limit set the current & total. dont calculate the limit.
                            if (totalRows <= rowsPerPage)
                            {
                                lblRowRange.Content = firstShownRow + " - " + totalRows;
                            }
                            //// if current page is equal to the total page , take limit from the total count
                            else if (currentPage == Convert.ToInt32(totalPages))
                            {
                                lblRowRange.Content = firstShownRow + " - " + totalRows;
                            }
                            else
                            {
                                lblRowRange.Content = firstShownRow + " - " + Convert.ToInt32(firstShownRow + (Convert.ToInt32(rowsPerPage) - 1));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CustomPage", ex.Message);
                    }
                    break;

                // Previous page
                case 3:
                    try
                    {
                        if (currentPage > 1)
                        {
                            //// set start & end row
                            int startRowNumber = 0;
                            int endRowNumber = 0;
                            endRowNumber = currentPage * limit;
                            endRowNumber = endRowNumber - limit;
                            startRowNumber = endRowNumber - limit + firstRowId;
                            endRowNumber = startRowNumber + limit - 1;

                            DataTable dtbl = new DataTable();
                            string sqlConnectionString = resultConnectionString.GetConnectionString();

                            SqlConnection conn = new SqlConnection(sqlConnectionString);
                            SqlCommand cmd = new SqlCommand("select * from " + selectedTable + " where id between @startRow and @endRow and jobId = @jobId ", conn);
                            cmd.Parameters.AddWithValue("@startRow", startRowNumber);
                            cmd.Parameters.AddWithValue("@endRow", endRowNumber);
                            cmd.Parameters.AddWithValue("@jobId", resultJobId);
                            SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                            adapter.Fill(dtbl);
                            currentPage = currentPage - 1;

                            //// bind the data to the grid
                            reportListView.ItemsSource = dtbl.DefaultView;
                            //// Dispose the data table
                            dtbl.Dispose();
                            //// decrement the counter
                            firstShownRow -= Convert.ToInt32(rowsPerPage);

                            //// if total count <= limit set the current & total. dont calculate the limit.
                            if (totalRows <= rowsPerPage)
                            {
                                lblRowRange.Content = firstShownRow + " - " + totalRows;
                            }
                            else
                            {
                                lblRowRange.Content = firstShownRow + " - " + Convert.ToInt32(firstShownRow + (Convert.ToInt32(rowsPerPage) - 1));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CustomPage", ex.Message);
                    }
                    break;

                // First page
                case 1:
                    try
                    {
                        int fstStartRow = 0;
                        int fstEndrow = 0;
                        fstStartRow = firstRowId;
                        fstEndrow = fstStartRow + limit - 1;

                        DataTable resultFirstTable = new DataTable();
                        string sqlConnectionString = resultConnectionString.GetConnectionString();

                        SqlConnection conn = new SqlConnection(sqlConnectionString);
                        SqlCommand cmd = new SqlCommand("select * from " + selectedTable + " where id between @startRow and @endRow and jobId = @jobId ", conn);
                        cmd.Parameters.AddWithValue("@startRow", fstStartRow);
                        cmd.Parameters.AddWithValue("@endRow", fstEndrow);
                        cmd.Parameters.AddWithValue("@jobId", resultJobId);
                        SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                        adapter.Fill(resultFirstTable);
                        currentPage = 1;

                        //// bind the data to the grid
                        reportListView.ItemsSource = resultFirstTable.DefaultView;
                        //// Dispose the data table
                        resultFirstTable.Dispose();
                        //// reset the counter
                        firstShownRow = 1;

                        //// if total count <= limit set the current & total. dont calculate the limit.
                        if (totalRows <= rowsPerPage)
                        {
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                        }
                        //// if current page is equal to the total page , take limit from the total count
                        else if (currentPage == Convert.ToInt32(totalPages))
                        {
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                        }
                        else
                        {
                            lblRowRange.Content = firstShownRow + " - " + Convert.ToInt32(firstShownRow + (Convert.ToInt32(rowsPerPage) - 1));
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CustomPage", ex.Message);
                    }
                    break;

                // Last page
                case 4:
                    try
                    {
                        int remainderRows = (int)((totalPages - 1) * rowsPerPage);
                        int lstStartRow = 0;
                        int lstEndrow = 0;

                        //// set start and end row
                        lstStartRow = firstRowId + remainderRows;
                        lstEndrow = lstStartRow + limit - 1;

                        //// copy the ressult to the data table
                        DataTable resultLastTable = new DataTable();
                        string sqlConnectionString = resultConnectionString.GetConnectionString();
                        SqlConnection conn = new SqlConnection(sqlConnectionString);
                        SqlCommand cmd = new SqlCommand("select * from " + selectedTable + " where id between @startRow and @endRow and jobId = @jobId ", conn);
                        cmd.Parameters.AddWithValue("@startRow", lstStartRow);
                        cmd.Parameters.AddWithValue("@endRow", lstEndrow);
                        cmd.Parameters.AddWithValue("@jobId", resultJobId);
                        SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                        adapter.Fill(resultLastTable);
                        currentPage = (int)totalPages;

                        //// bind the data to the grid
                        reportListView.ItemsSource = resultLastTable.DefaultView;
                        //// Dispose the data table
                        resultLastTable.Dispose();
                        //// set the counter
                        if (totalRows > rowsPerPage)
                        {
                            firstShownRow = totalRows - Convert.ToInt32(rowsPerPage);
                        }

                        //// if total count <= limit set the current & total. dont calculate the limit.
                        if (totalRows <= rowsPerPage)
                        {
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                        }
                        //// if current page is equal to the total page , take limit from the total count
                        else if (currentPage == Convert.ToInt32(totalPages))
                        {
                            firstShownRow = ((currentPage - 1) * Convert.ToInt32(rowsPerPage)) + 1;
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                        }
                        else
                        {
                            lblRowRange.Content = firstShownRow + " - " + Convert.ToInt32(firstShownRow + (Convert.ToInt32(rowsPerPage) - 1));
                        }
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "CustomPage", ex.Message);
                    }
                    break;
            }

            txtCurrentPage.Text = currentPage.ToString();
            lblPageCount.Content = totalPages;
        }

        /// <summary>
        /// Txt current page key down
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtCurrentPage_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                firstShownRow = 1;

                if (e.Key == Key.Enter)
                {
                    int customPage = 0;
                    try
                    {
                        customPage = Convert.ToInt32(txtCurrentPage.Text);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_KeyDown", ex.Message);
                    }

                    if (customPage > 0 && customPage <= totalPages)
                    {
                        int customStartRow = 0;
                        int customendrow = 0;

                        customStartRow = customPage - 1;
                        customStartRow = customStartRow * rowsPerPage;

                        //// set start and end row
                        customStartRow = firstRowId + customStartRow;
                        customendrow = customStartRow + rowsPerPage - 1;

                        // get the result 
                        DataTable currentPageTable = new DataTable();
                        string sqlConnectionString = resultConnectionString.GetConnectionString();

                        SqlConnection conn = new SqlConnection(sqlConnectionString);
                        SqlCommand cmd = new SqlCommand("select * from " + selectedTable + " where id between @startRow and @endRow and jobId = @jobId ", conn);
                        cmd.Parameters.AddWithValue("@startRow", customStartRow);
                        cmd.Parameters.AddWithValue("@endRow", customendrow);
                        cmd.Parameters.AddWithValue("@jobId", resultJobId);
                        SqlDataAdapter adapter = new SqlDataAdapter(cmd);
                        adapter.Fill(currentPageTable);

                        //// set counter
                        currentPage = customPage;

                        //// bind the data to the grid
                        reportListView.ItemsSource = currentPageTable.DefaultView;

                        //// Dispose the data table
                        currentPageTable.Dispose();

                        //// if total count <= limit set the current & total. dont calculate the limit.
                        if (totalRows <= rowsPerPage)
                        {
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                            return;
                        }

                        //// if current page is equal to the total page , take limit from the total count
                        if (currentPage == Convert.ToInt32(totalPages))
                        {
                            firstShownRow = ((currentPage - 1) * Convert.ToInt32(rowsPerPage)) + 1;
                            lblRowRange.Content = firstShownRow + " - " + totalRows;
                            return;
                        }

                        firstShownRow = ((currentPage - 1) * Convert.ToInt32(rowsPerPage)) + 1;
                        lblRowRange.Content = firstShownRow + " - " + System.Convert.ToInt32(firstShownRow + (System.Convert.ToInt32(rowsPerPage) - 1));
                    }
                    else if (customPage > totalPages)
                    {
                        MessageBox.Show("Maximum allowed value is " + totalPages);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtCurrentPage_KeyDown", ex.Message);
            }
        }

        /// <summary>
        /// Txt page limit key down
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtPageLimit_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Enter)
                {
                    int pg = 0;
                    try
                    {
                        pg = Convert.ToInt32(txtPageLimit.Text);
                    }
                    catch (Exception ex)
                    {
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtPageLimit_KeyDown", ex.Message);
                    }

                    if (pg > 5000)
                    {
                        MessageBox.Show("Page limits should not exceed 5000");
                        return;
                    }

                    if (pg > 0)
                    {
                        rowsPerPage = pg;
                        LoadGridData(selectedTable);
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ViewResult", "txtPageLimit_KeyDown", ex.Message);
            }
        }

        private void btnResetColWidthInRepoRuntime_Click(object sender, RoutedEventArgs e)
        {

        }

        private void RV_KeyDown(object sender, KeyEventArgs e)
        {

        }
    }
}
