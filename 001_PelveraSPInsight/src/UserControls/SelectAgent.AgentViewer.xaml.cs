/*
 * Fills in a provisioned agent's entry in the agent list shown on this page. It finds the entry in
 * the home window's collection by server name and port, colours it by farm type and scores how
 * much of its settings are configured. It then calls the agent through a broadcast proxy to learn
 * its status, farm and license details. When the agent answers, its user is granted db_owner on
 * the application database if SQL uses Windows Authentication. Last, the agent list is reloaded on
 * the dispatcher and the page header is refreshed with counts of registered and evaluation
 * servers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using Pelvera.Windows.Application;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Communication;
using System.Windows.Threading;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Dialogs;
using Pelvera.SPInsight.Core.Common;
using System.Xaml;
using System.Windows.Shell;
using System.Windows.Forms.Integration;
using System.Windows.Media.Animation;
namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page, IDisposable
    {
        /// <summary>
        /// Adds the provision agent to viewer.
        /// </summary>
        /// <param name="agent">The agent.</param>
        public async void AddProvisionAgentToViewer(ProvisionAgent agent)
        {
            // The method is async void, so callers cannot await it or see its exceptions; this
            // outer catch logs anything not handled further in.
            try
            {
                // Both settings objects are read once up front and used only to add to the entry's
                // progress score below.
                IISSettings iisSettings = IISSettings.CreateInstance(false);
                DirectorySettings directorySettings = DirectorySettings.CreateInstance(false);

                // Home is resolved lazily from the application's main window the first time it is
                // needed, and kept for later calls.
                if (Home == null)
                {
                    Home = Application.Current.MainWindow as Home;
                }

                if (Home.HomeViewModel.AgentCollection != null)
                {
                    // Entries are matched on both agent name and port, so two agents on one server
                    // with different ports stay separate.
                    AgentViewModel provisionAgent = Home.HomeViewModel.AgentCollection.Where(m => m.AgentName == agent.ServerName && m.Port == agent.Port).FirstOrDefault();

                    if (provisionAgent != null)
                    {
                        provisionAgent.Tag = agent.Farm.Id;

                        provisionAgent.FarmType = agent.FarmType;

                        // Farm types not listed here leave the entry's existing Color unchanged.
                        switch (provisionAgent.FarmType)
                        {
                            case "Production":
                                provisionAgent.Color = "#C8FF8A";
                                break;
                            case "UAT":
                                provisionAgent.Color = "#FFAC91";
                                break;
                            case "Development":
                                provisionAgent.Color = "#FF8F3E";
                                break;
                            case "Test":
                                provisionAgent.Color = "#739BFF";
                                break;
                            case "QA":
                                provisionAgent.Color = "#3EECFF";
                                break;
                            default:
                                break;
                        }

                        // Progress starts at 50 for a registered agent, and each settings area
                        // found for this server adds 25; for example, IIS settings but no
                        // directory settings give 0 → 50 → 75.
                        if (provisionAgent.SettingsProgress == 0)
                        {
                            provisionAgent.SettingsProgress = 50;
                        }
                        if (iisSettings != null)
                        {
                            List<IISSettings.IISSettingsClass> iisLogList = iisSettings.IISLogList;
                            // Matching is by server name only, unlike the port-aware lookup above.
                            if (iisLogList.Where(m => m.AgentName == agent.ServerName).Count() > 0)
                            {
                                provisionAgent.SettingsProgress += 25;
                            }
                        }
                        if (directorySettings != null)
                        {
                            List<DirectorySettings.DirectorySettingsClass> aDSettingsInfoList = directorySettings.ADSettingsInfoList;
                            if (aDSettingsInfoList.Where(m => m.AgentName == agent.ServerName).Count() > 0)
                            {
                                provisionAgent.SettingsProgress += 25;
                            }
                        }

                        Binding binding = new Binding();
                        try
                        {
                            // The proxy is addressed by the entry's agent name and port; any
                            // failure while connecting or reading details falls to the inner catch
                            // and marks the agent Not Connected.
                            using (IBroadcastService proxy = binding.CreateProxy(provisionAgent.AgentName, provisionAgent.Port))
                            {
                                bool isAvailable = proxy.IsAgentAvailable();

                                if (isAvailable)
                                {
                                    provisionAgent.AgentStatus = "Connected";

                                    // The binding and its proxy are disposed as soon as the
                                    // details arrive, before the slower database grant runs.
                                    Dictionary<string, string> agentDetails = proxy.GetAgentDetails();

                                    ((IDisposable)binding.Proxy).Dispose();
                                    binding.Dispose();

                                    // An empty details dictionary leaves the agent Connected but
                                    // skips the field copy and the visibility changes below. If
                                    // any expected key is absent, the dictionary indexer throws
                                    // and the inner catch marks the agent Not Connected.
                                    if (agentDetails.Count > 0)
                                    {
                                        provisionAgent.CentralAdminUrl = agentDetails["Central Admin Url"];
                                        provisionAgent.FarmId = agentDetails["Farm Id"];
                                        provisionAgent.SharePointVersion = agentDetails["SharePoint Version"];

                                        // Only the leading major number is checked; for example
                                        // "15.0.4569" maps to "SharePoint 2013", and any other
                                        // non-empty value falls to "SharePoint 2007". An empty
                                        // version leaves Type unchanged.
                                        if (provisionAgent.SharePointVersion != "")
                                        {
                                            if (provisionAgent.SharePointVersion.StartsWith("16"))
                                            {
                                                provisionAgent.Type = "SharePoint 2016";
                                            }
                                            else if (provisionAgent.SharePointVersion.StartsWith("15"))
                                            {
                                                provisionAgent.Type = "SharePoint 2013";
                                            }
                                            else if (provisionAgent.SharePointVersion.StartsWith("14"))
                                            {
                                                provisionAgent.Type = "SharePoint 2010";
                                            }
                                            else
                                            {
                                                provisionAgent.Type = "SharePoint 2007";
                                            }
                                        }

                                        // Convert.ToInt32 throws on a non-numeric value, which the
                                        // inner catch turns into a Not Connected status.
                                        provisionAgent.AgentLicenseType = Convert.ToInt32(agentDetails["Agent Eval Type"]);
                                        provisionAgent.LicenseType = agentDetails["Eval Type"];
                                        provisionAgent.AgentId = agentDetails["Agent Id"];
                                        provisionAgent.AgentUserName = agentDetails["Agent User Name"];

                                        // The grant runs only after AgentUserName has been copied
                                        // from the details; the grant method logs its own errors
                                        // and does not throw.
                                        await GrantAccessToDataBaseForSPUser(provisionAgent.AgentUserName);

                                        // These settings switch the entry from its loading view to
                                        // the connected view, showing the Proceed and Delete
                                        // buttons.
                                        provisionAgent.Image = "Collapsed";
                                        provisionAgent.ConnectedVisibility = System.Windows.Visibility.Visible;
                                        provisionAgent.DisconnectedVisibility = System.Windows.Visibility.Collapsed;
                                        provisionAgent.LoadingVisibility = System.Windows.Visibility.Collapsed;
                                        provisionAgent.SPVersionBracketsVisibility = System.Windows.Visibility.Visible;
                                        provisionAgent.ProceedButtonVisibility = System.Windows.Visibility.Visible;
                                        provisionAgent.DeleteButtonVisibility = System.Windows.Visibility.Visible;
                                    }
                                }
                                else
                                {
                                    // An agent that is reachable but reports itself unavailable
                                    // keeps the Delete button but hides Proceed, so it can be
                                    // removed but not opened.
                                    provisionAgent.AgentStatus = "Not Connected";
                                    provisionAgent.ConnectedVisibility = System.Windows.Visibility.Collapsed;
                                    provisionAgent.DisconnectedVisibility = System.Windows.Visibility.Visible;
                                    provisionAgent.LoadingVisibility = System.Windows.Visibility.Collapsed;
                                    provisionAgent.SPVersionBracketsVisibility = System.Windows.Visibility.Collapsed;
                                    provisionAgent.ProceedButtonVisibility = System.Windows.Visibility.Hidden;
                                    provisionAgent.DeleteButtonVisibility = System.Windows.Visibility.Visible;
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // On any error the entry is shown as disconnected in the same way as
                            // an unavailable agent, and the failure is logged twice: once with the
                            // stack details and once with the agent id and server.
                            provisionAgent.AgentStatus = "Not Connected";
                            provisionAgent.ConnectedVisibility = System.Windows.Visibility.Collapsed;
                            provisionAgent.DisconnectedVisibility = System.Windows.Visibility.Visible;
                            provisionAgent.LoadingVisibility = System.Windows.Visibility.Collapsed;
                            provisionAgent.Image = "Collapsed";
                            provisionAgent.ProceedButtonVisibility = System.Windows.Visibility.Hidden;
                            provisionAgent.DeleteButtonVisibility = System.Windows.Visibility.Visible;
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", "Error Message", e.Message, e.StackTrace, e.TargetSite.Name);
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentConnect", "LoadConnectedAgent", string.Format("Unable to connect to the agent {0} belonging to {1}", agent.AgentId, agent.ServerName), e.Message);
                        }
                    }
                    else
                    {
                        // With no matching entry, agent details are loaded first and the list is
                        // then rebuilt, so that the new agent can appear.
                        await LoadAgentDetails();
                        LoadConnectedAgents(true, false);
                    }

                    // The list is reloaded again on the UI dispatcher in every case where the
                    // collection exists, so the updated entry is shown.
                    await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            LoadConnectedAgents(true, false);
                        }));

                    // The header counts are refreshed last, after any change to the agent list.
                    await UpdateServerHeaderSettings();
                }
            }
            catch (Exception e)
            {
                // Errors are logged under a different method name than this one, which matters
                // when searching the log.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "UpdatedConnectedAgent", e.Message);
            }
        }

        /// <summary>
        /// AddUserToDatabase
        /// </summary>
        /// <param name="userName">The user name.</param>
        public async Task GrantAccessToDataBaseForSPUser(string userName)
        {
            try
            {
                // The grant is made only when the source SQL settings exist and use Windows
                // Authentication; otherwise the method does nothing.
                ConfigurationSettings configurationSettings = ConfigurationSettings.CreateInstance(false);
                DBConnectionString dbstring = new DBConnectionString();

                if (configurationSettings != null && configurationSettings.SourceSQL.AuthenticationMode == "Windows Authentication")
                {
                    using (SharePointContext dbcon = new SharePointContext(dbstring.GetConnectionString()))
                    {
                        // The user name is passed as a SQL parameter rather than joined into the
                        // command text, and a null name is sent as an empty string.
                        dbcon.Database.ExecuteSqlCommand("exec sp_addrolemember 'db_owner', @userName", new SqlParameter("@userName", userName ?? string.Empty));
                        await dbcon.SaveChangesAsync();
                    }
                }
            }
            catch (Exception e)
            {
                // Failures are logged and swallowed, so the caller goes on as if the grant
                // succeeded.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "GrantAccessToDataBaseForSPUser", e.Message);
            }
        }
        /// <summary>
        /// Updates the server header settings.
        /// </summary>
        public async Task UpdateServerHeaderSettings()
        {
            try
            {
                DBConnectionString dbstring = new DBConnectionString();
                using (var db = new SharePointContext(dbstring.GetConnectionString()))
                {
                    // LicenseType 1 is counted as evaluation and every other value as registered;
                    // for example, agents with types 1, 2 and 2 give 2 registered and 1
                    // evaluation.
                    int RegisteredServerCount = db.ProvisionAgents.Where(m => m.LicenseType != 1).Count();
                    int evalServerCount = db.ProvisionAgents.Where(m => m.LicenseType == 1).Count();

                    // The counts are taken on the calling thread, but the text block is a UI
                    // element, so the header text is set through the dispatcher.
                    await Dispatcher.BeginInvoke(new Action(() =>
                        {
                            // With 2 registered and 1 evaluation server this reads "SharePoint
                            // Servers - (2 - Registered Servers, 1 - Evaluation Servers)".
                            tblkSharePointServers.Text = "SharePoint Servers - (" + RegisteredServerCount + " - Registered Servers, " + evalServerCount + " - Evaluation Servers)";
                        }));
                }
            }
            catch (Exception e)
            {
                // A failed database read leaves the header text as it was.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "UpdateConnectedAgent", "Server Header Changes", e.Message);
            }
        }
    }
}
