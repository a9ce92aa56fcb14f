/*
 * Backs two page buttons with database work. One removes a web application from Favorites: it
 * clears that record's IsFavorite flag through the SharePointContext entity model, then reloads
 * the favorites list and either refreshes the grid or shows the empty-list placeholder. The other
 * runs two raw SQL maintenance batches, shrinking the log file and then data file 1, each on its
 * own SqlConnection. It then stores the run time as LastTruncationDate in the configuration
 * settings. Failures are logged, or shown in a dialog for the SQL steps.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using Pelvera.Windows.Application;
using System.Linq.Expressions;
using System.Linq;
using Pelvera.Windows.Application.Logging;
using System.Data.SqlClient;
using System.Data.Entity;
using Microsoft.SharePoint.Client;
using System.Windows.Forms.Integration;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page
    {
        private async void WebApplicationRemoveButton_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The button sits inside a data template, so its TemplatedParent is the
                // ContentPresenter whose Content is the WebApplicationModel bound to that row.
                Button actionButton = sender as Button;
                ContentPresenter grdTemp = actionButton.TemplatedParent as ContentPresenter;
                WebApplicationModel model = grdTemp.Content as WebApplicationModel;
                if (CloseAction("Are you sure you want to remove the web application '" + model.Title + "' from Favorites section?", 160) != MessageBoxResult.Yes || model == null)
                {
                    return;
                }

                DBConnectionString connString = new DBConnectionString();
                string connectionString = connString.GetConnectionString();

                using (var SPModels = new SharePointContext(connectionString))
                {
                    // Matches on UniqueId. If no record matches, nothing is changed and
                    // SaveChangesAsync below has nothing to write.
                    var webapp = SPModels.ProvisionWebApplications.Where(m => m.UniqueId == model.WebApplicationUniqueId).FirstOrDefault();

                    if (webapp != null)
                        webapp.IsFavorite = false;


                    await SPModels.SaveChangesAsync();

                }

                // Reloads favorites from the database so the grid no longer holds the removed
                // entry before its count is checked.
                this.FavoriteWebApplicationLoad();

                // Once the last favorite is removed the count is zero, so the noserver placeholder
                // is shown instead of refreshing an empty grid.
                if (this.serverConnectionGridView.Count > 0)
                {
                    await Dispatcher.BeginInvoke(new Action(() => this.serverConnectionGridView.Refresh()));
                }
                else
                {
                    await Dispatcher.BeginInvoke(new Action(() => this.noserver.Visibility = Visibility.Visible));
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "WebApplicationRemoveButton_Click", ex.Message);
            }
        }

        private async void truncateButton_Click(object sender, RoutedEventArgs e)
        {
            // Stays DateTime.MinValue when the connection string is empty, and that value is still
            // saved as LastTruncationDate below.
            DateTime dt = DateTime.MinValue;
            ConfigurationSettings configSettings = ConfigurationSettings.CreateInstance(false);
            string dataBaseName = configSettings.SourceSQL.DatabaseName;
            // Set when either SQL step throws. While it stays false, including when no SQL step
            // ran, the success prompt is shown.
            bool flag = false;

            try
            {
                DBConnectionString connString = new DBConnectionString();
                string connectionString = connString.GetConnectionString();

                if (connectionString != "")
                {
                    #region Shrink Database

                    try
                    {
                        using (SqlConnection connection = new SqlConnection(connectionString))
                        {
                            await connection.OpenAsync();
                            // Doubling "]" keeps the name inside the bracketed identifier, for
                            // example "a]b" becomes "[a]]b]". A null name becomes empty.
                            string quotedName = (dataBaseName ?? "").Replace("]", "]]");
                            // Switches the recovery model to SIMPLE so the log can be shrunk,
                            // shrinks the logical file named "<database>_log", then restores FULL
                            // recovery.
                            string Query = @"ALTER DATABASE [" + quotedName + "] SET RECOVERY SIMPLE DBCC SHRINKFILE ( [" + quotedName + "_log]) ALTER DATABASE [" + quotedName + "] SET RECOVERY FULL ";
                            using (SqlCommand command = new SqlCommand(Query, connection))
                            {
                                await command.ExecuteNonQueryAsync();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Queued without await, so the method goes on to the next step instead of
                        // waiting for the dialog to close.
                        this.Dispatcher.BeginInvoke(new Action(() => MessageBox.Show(this.ownerWindow, ex.Message, Pelvera.SPInsight.Core.Common.Product.Name ?? "Dockit SharePoint Manager", MessageBoxButton.OK, MessageBoxImage.Hand)));
                        flag = true;
                    }

                    #endregion

                    #region Truncate Database

                    // Runs even when the shrink step failed, because each step catches its own
                    // exception.
                    try
                    {
                        using (SqlConnection connection = new SqlConnection(connectionString))
                        {
                            await connection.OpenAsync();
                            //Truncate Query
                            string Query = @"DBCC SHRINKFILE(1, TRUNCATEONLY) DBCC SHRINKFILE(1)";

                            using (SqlCommand command = new SqlCommand(Query, connection))
                            {
                                await command.ExecuteNonQueryAsync();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        this.Dispatcher.BeginInvoke(new Action(() => MessageBox.Show(this.ownerWindow, ex.Message, Pelvera.SPInsight.Core.Common.Product.Name ?? "Dockit SharePoint Manager", MessageBoxButton.OK, MessageBoxImage.Hand)));
                        flag = true;
                    }

                    // Recorded inside the non-empty branch even if one or both steps failed.
                    dt = DateTime.Now;

                    #endregion
                }

                #region Last Truncation Date

                configSettings.SourceSQL.LastTruncationDate = dt;
                configSettings.Save();

                #endregion

                try
                {
                    if (!flag)
                        await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            ReportMessageBox prompt = new ReportMessageBox();
                            prompt.Message.Text = "'" + dataBaseName + "' Database is truncated. ";
                            prompt.Height = 120;
                            // Only the Cancel button is left visible, so it is the one control
                            // that dismisses the prompt.
                            prompt.OkButton.Visibility = System.Windows.Visibility.Collapsed;
                            prompt.Cancel.Visibility = System.Windows.Visibility.Visible;
                            prompt.Owner = this.ownerWindow;
                            prompt.Activate();
                            prompt.ShowDialog();
                        }));
                }
                catch (Exception ex)
                {
                    Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "truncateButton_Click", ex.Message);
                }
            }
            catch (Exception ex)
            {
                // Catches failures outside the SQL steps, such as reading the connection string or
                // saving the configuration. When configuration saving fails, the success prompt is
                // skipped.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "truncateButton_Click", ex.Message);
            }
        }
    }
}
