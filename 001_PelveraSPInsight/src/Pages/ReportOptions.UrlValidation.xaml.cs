/*
 * Validates the site URL typed for a report and loads list template names for the list filter,
 * working on the ReportOptions page's shared connection state. IsValidURL reads the text box on
 * the UI thread and normalises the address. It then connects through requestManager and requires
 * the entered site to share its top site with reportProperties.Url. After that it applies scope
 * rules that depend on the selected report and the scope radio buttons. currentSPWeb is cached
 * between calls and reused by btnlistTypes_Click; requestManager may be replaced when its
 * credential has an empty user name. Control changes go through Dispatcher.BeginInvoke, and most
 * of those calls are awaited, so the flags they set are seen by the code that follows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Animation;
using De.TorstenMandelkow.MetroChart;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.UI;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SharePoint.Remoting;
using Pelvera.SharePoint.Remoting.RequestManagement;
using System.Net;
using System.Net.Security;
using System.Windows.Threading;
using System.Web.Security;
using System.ServiceModel;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Holds one display name and has no behaviour of its own.
    /// </summary>
    public class SelectedUser
    {
        public string Name { get; set; }
    }
    /// <summary>
    /// Interaction logic for ReportOptions.xaml
    /// </summary>
    public partial class ReportOptions : Page
    {
        /// <summary>
        /// Checks that the entered address fits the chosen report scope and returns false, with a
        /// message shown, when it does not. Any exception not caught below is logged and the method
        /// returns false.
        /// </summary>
        private async Task<bool> IsValidURL()
        {
            // Starts true, and each failing check sets it to false. A path that runs no check
            // therefore reports the URL as valid.
            bool result = true;
            Action action1 = null;
            Action action = null;
            try
            {
                NetworkCredential networkCredential = null;
                NetworkCredential networkCredential2 = null;
                string statusText = "";
                string tempUrl = "";
                string UrlTagForBrowse = "";
                // Both text boxes must be read on the UI thread, so the dispatcher call is awaited
                // before tempUrl is used. The browse value is found by walking from txtBrowseCurrentSiteCollectionURL's first
                // visual child up to its Border parent.
                await this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    DependencyObject child = VisualTreeHelper.GetChild(txtBrowseCurrentSiteCollectionURL, 0);
                    DependencyObject parent = Pelvera.Windows.Application.UI.VisualTreeHelpers.GetParent(child);
                    if (parent is System.Windows.Controls.Border)
                    {
                        UrlTagForBrowse = (((System.Windows.Controls.Border)parent).Child as System.Windows.Controls.TextBox).Text.Trim();
                    }
                    tempUrl = this.txtBrowseCurrentSiteCollectionURL.Text.Trim();
                }));
                // UnescapeDataString is applied only when the last character is '%'. UrlDecode
                // below decodes again in every case and also turns '+' into a space, so "a%2Bb"
                // becomes "a+b" and "a+b" becomes "a b".
                if (tempUrl.EndsWith("%"))
                {
                    tempUrl = Uri.UnescapeDataString(tempUrl);
                }
                if (tempUrl.EndsWith("/"))
                {
                    tempUrl = tempUrl.TrimEnd('/');
                }
                tempUrl = System.Web.HttpUtility.UrlDecode(tempUrl);
                try
                {
                    statusText = "";
                    // The report's own URL is connected first, and its TopSiteUrl becomes the
                    // reference that the entered address must share.
                    string oldWebSiteUrl = requestManager.Connect(reportProperties.Url, ref statusText, null).TopSiteUrl;
                    string str = "\\";
                    taskSettings.SourceSite.DomainUserName = taskSettings.SourceSite.DomainUserName.TrimStart(str.ToCharArray());
                    networkCredential = (System.Net.NetworkCredential)Pelvera.SPInsight.Core.ProfileManagerBase.GetNetworkCredential(taskSettings.SourceSite.DomainUserName);
                    networkCredential2 = (System.Net.NetworkCredential)requestManager.Credentials;
                    // The manager is rebuilt with the profile credential only when its current
                    // credential has an empty user name, and the Connect calls below use the
                    // rebuilt manager.
                    if (networkCredential2.UserName == "")
                    {
                        requestManager = new HttpRequestManager(networkCredential, RequestParityProvider.GetRequestParity(), taskSettings.SourceSite.Provider);
                    }
                    // The cached web is reused when its Url already equals tempUrl, which avoids a
                    // second connection for the same address.
                    if (currentSPWeb == null)
                    {
                        currentSPWeb = requestManager.Connect(tempUrl, ref statusText, null);
                    }
                    else
                    {
                        if (tempUrl != currentSPWeb.Url)
                        {
                            currentSPWeb = requestManager.Connect(tempUrl, ref statusText, null);
                        }
                    }
                    if (currentSPWeb.TopSiteUrl == oldWebSiteUrl)
                    {
                        result = true;
                    }
                    else
                    {
                        result = false;
                        await this.Dispatcher.BeginInvoke((Action)(() =>
                        {
                            this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                            this.lblUrlError.Text = "Please enter a web application url";
                        }));
                    }
                }
                catch (Exception ex)
                {
                    result = false;
                    // This call is not awaited, so the message is queued and appears once the UI
                    // thread is free, possibly after the method has returned.
                    this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                        this.lblUrlError.Text = "Please enter a web application url";
                    }));
                }

                // Returning here keeps the scope checks below from running on a failed or
                // mismatched connection.
                if (!result)
                {
                    return false;
                }
                // An address equal to the connection URL and one that differs both show a message
                // when selectedReportName is in reportWithScopeWithItems. The lambda sets result on the UI thread, and because that
                // call is awaited, the change is seen before the checks further down.
                if (tempUrl == currentSPWeb.Url)
                {
                    if (Enumerable.Contains<string>(reportWithScopeWithItems, selectedReportName))
                    {
                        Dispatcher dispatcher = this.Dispatcher;
                        if (action == null)
                        {
                            action = delegate
                            {
                                result = false;
                                this.lblUrlError.Text = "Please enter a web url";
                            };
                        }
                        await dispatcher.BeginInvoke(action);
                    }
                }
                else
                {
                    if (Enumerable.Contains<string>(reportWithScopeWithItems, selectedReportName))
                    {
                        Dispatcher dispatcher = this.Dispatcher;
                        if (action1 == null)
                        {
                            action1 = delegate
                            {
                                result = false;
                                this.lblUrlError.Text = "Given URL appears to be a Site URL. Please select an appropriate Report Scope.";
                            };
                        }
                        await dispatcher.BeginInvoke(action1);
                    }
                }
                if (UrlTagForBrowse == "" || UrlTagForBrowse != tempUrl)
                {
                    // remoteType starts at 0 and GetRemoteObject sets it through the ref argument
                    // before the lambda reads it.
                    RemoteObjectType remoteType = 0;
                    currentSPWeb.GetRemoteObject(tempUrl, ref remoteType);

                    await this.Dispatcher.BeginInvoke((Action)(() =>
                    {
                        // On cancellation the lambda changes nothing, so the method returns
                        // whatever result the earlier steps left, which may be true.
                        if (cancellationTokenSource.IsCancellationRequested)
                        {
                            return;
                        }
                        // A web object passes only for a report in reportWithScopeWithItems with
                        // the current-web scope chosen; every other case fails.
                        if (remoteType == RemoteObjectType.WebsiteObject)
                        {
                            if (Enumerable.Contains<string>(reportWithScopeWithItems, selectedReportName) && radioButtonScopeCurrentWeb.IsChecked == true)
                            {
                                result = true;
                            }
                            else
                            {
                                this.lblUrlError.Text = "Please enter a web url";
                                this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                btnGenerate.IsEnabled = true;
                                result = false;
                            }
                        }
                        else if (remoteType == RemoteObjectType.SiteObject || remoteType == RemoteObjectType.SiteSubscriptionObject)
                        {
                            if (Enumerable.Contains<string>(reportWithScopeWithItems, selectedReportName) && radioButtonScopeCurrentWeb.IsChecked == true)
                            {
                                this.lblUrlError.Text = "Given URL appears to be a Site URL. Please select an appropriate Report Scope.";
                                this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                btnGenerate.IsEnabled = true;
                                result = false;
                            }
                            else
                            {
                                this.lblUrlError.Text = "Please enter a web url";
                                this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                btnGenerate.IsEnabled = true;
                                result = false;
                            }
                        }
                        else if (Enumerable.Contains<string>(reportWithScopeWithItems, selectedReportName))
                        {
                            if (radioButtonScopeCurrentWeb.IsChecked == true)
                            {
                                this.lblUrlError.Text = "Given URL appears to be a Site URL. Please select an appropriate Report Scope.";
                                this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                btnGenerate.IsEnabled = true;
                                result = false;
                            }
                            else
                            {
                                result = true;
                            }
                        }
                        else if (Enumerable.Contains<string>(scopeReportsWhichHaveOnlyApplications, selectedReportName))
                        {
                            if (radioButtonScopeCurrentWeb.IsChecked == true)
                            {
                                SPWeb rootWeb = currentSPWeb.GetRootWeb(currentSPWeb);
                                if (rootWeb.Url != currentSPWeb.Url)
                                {
                                    this.lblUrlError.Text = "Please enter a web application url";
                                    this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                    this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                    btnGenerate.IsEnabled = true;
                                    result = false;
                                }
                            }
                        }
                        else if (radioButtonScopeWeb.IsChecked == true)
                        {
                            SPWeb rootWeb = currentSPWeb.GetRootWeb(currentSPWeb);
                            if (rootWeb.Url != currentSPWeb.Url)
                            {
                                this.lblUrlError.Text = "Please enter a web application url";
                                this.urlErrorPanel.Visibility = System.Windows.Visibility.Visible;
                                this.progressPanel.Visibility = System.Windows.Visibility.Hidden;
                                btnGenerate.IsEnabled = true;
                                result = false;
                            }
                        }
                    }));
                }

            }
            catch (Exception ex)
            {
                result = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "IsValidURL", ex.Message);
            }

            return result;
        }

        /// <summary>
        /// Connects if no connection exists yet, then fills cmbListSelection with list template names. ShowProgressLoader runs
        /// before the connection attempt and ResetFilterType after it, both on the UI thread.
        /// </summary>
        private async void btnlistTypes_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                await Dispatcher.BeginInvoke(new Action(ShowProgressLoader));

                // The scope URL is normalised in place, so _currentScopeURL keeps the trimmed and
                // decoded form after the connection is made.
                if (currentSPWeb == null)
                {
                    if (this._currentScopeURL.EndsWith("/"))
                    {
                        this._currentScopeURL = this._currentScopeURL.TrimEnd('/');
                    }
                    this._currentScopeURL = System.Web.HttpUtility.UrlDecode(this._currentScopeURL);

                    string statusText = "";
                    currentSPWeb = requestManager.Connect(this._currentScopeURL, ref statusText, null);
                }

                await Dispatcher.BeginInvoke(new Action(ResetFilterType));

                List<ListTemplate> listTemplatesCollection = currentSPWeb.GetListTemplates();

                await Dispatcher.BeginInvoke((Action)(() =>
                {
                    foreach (ListTemplate listTemplate in listTemplatesCollection)
                    {
                        switch (selectedReportName)
                        {
                            // For this report only templates whose TemplateBaseType is "1" are
                            // listed; every other report lists all templates.
                            case "Checked Out Documents (Library Only)":
                                if (listTemplate.TemplateBaseType == "1")
                                {
                                    cmbListSelection.Items.Add(listTemplate.TemplateDisplayName);
                                }
                                break;
                            default:
                                cmbListSelection.Items.Add(listTemplate.TemplateDisplayName);
                                break;
                        }
                    }

                    // Selects the first added name and hides the loading indicator once the loop
                    // has finished.
                    cmbListSelection.SelectedIndex = 0;
                    listTemplatesLoading.Visibility = Visibility.Collapsed;
                }));
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportOptions", "btnlistTypes_Click", ex.Message);
            }
        }
    }
}
