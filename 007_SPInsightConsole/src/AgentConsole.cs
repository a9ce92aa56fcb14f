/*
 * A Windows Forms console that configures, starts, stops and monitors the one Windows service
 * named in serviceName. On load it shows the input boxes that start hidden. It then reads saved
 * port and server settings from an XML file under the common application data folder. After that
 * it queries WMI for the service's logon account and state, which decide the buttons, labels and
 * charts. Starting saves the settings, sets the service logon through the advapi32
 * ChangeServiceConfig call, starts the service and calls SetValues. SetValues creates performance
 * counters for the service process and enables refreshTimer. Each one-second tick samples CPU and
 * memory into rolling histories of at most 60 entries and rebuilds both charts from those
 * histories.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Management;
using System.Diagnostics;

using Agent;
using BririVan.Common;
using BririVan.Core;
using BririVan.Models;
using System.Drawing;
using System.Drawing.Imaging;
using System.Net;
using System.Security.Principal;
using System.Windows.Forms.DataVisualization.Charting;


namespace SPInsightConsole
{
    public partial class AgentConsole : Form
    {
        /// <summary>
        /// Used by ServiceController and by both WMI queries. SetValues hard-codes the same text as
        /// the performance counter instance instead of reading this field, so a change here must be
        /// repeated there.
        /// </summary>
        public string serviceName = "DockitSPMgrService";

        /// <summary>
        /// Both counters stay null until SetValues runs. refreshTimer_Tick skips a sample while its
        /// counter is null.
        /// </summary>
        internal PerformanceCounter CpuCounter = null;
        internal PerformanceCounter MemoryCounter = null;
        /// <summary>
        /// Host RAM in GB, rounded to two decimals by SetValues. SetMemoryLineChart uses it as the
        /// Y-axis interval.
        /// </summary>
        double totalHostMemory;
        /// <summary>
        /// Rolling windows of at most 60 samples, one per timer tick. CPU is stored as a whole
        /// percent of the whole machine, and memory is stored in GB.
        /// </summary>
        internal List<double> cpuHistory = new List<double>();
        internal List<double> memoryHistory = new List<double>();
        /// <summary>
        /// InitializeComponent must run first because later steps touch controls. Logging is set up
        /// before SetProductInfo because SetProductInfo logs its own failure. Any exception is
        /// shown in a message box and the form is still created, possibly only partly set up.
        /// </summary>
        public AgentConsole()
        {
            try
            {
                InitializeComponent();
                InitializeLogPath();
                SetProductInfo();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Passes the running executable's version resource to Product.InitializeProductInfo. If
        /// reading it fails, the failure is logged and the overload taking four empty strings is
        /// called instead, so product info is initialised either way.
        /// </summary>
        private static void SetProductInfo()
        {
            FileVersionInfo info = null;
            try
            {
                info = FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
            }
            catch (Exception ex)
            {
                info = null;
                Log.WriteLog(LogLevel.Exception, "ServiceInitializer", "InitializeProductInfo", new string[] { ex.Message });
            }
            if (info != null)
            {
                BririVan.Models.Product.InitializeProductInfo(info);
            }
            else
            {
                BririVan.Models.Product.InitializeProductInfo(string.Empty, string.Empty, string.Empty, string.Empty);
            }
        }
        /// <summary>
        /// Checks whether the insight service is installed
        /// </summary>
        /// <param name="serviceName"></param>
        /// <returns></returns>
        public bool IsServiceInstalled(string serviceName)
        {
            try
            {
                ServiceController[] services = ServiceController.GetServices();
                foreach (ServiceController sc in services)
                {
                    // String == is an ordinal, case-sensitive match, so a name that differs only
                    // in letter case is reported as not installed.
                    if (sc.ServiceName == serviceName)
                    {
                        // When the service is running, the three credential boxes are made
                        // read-only. Nothing in this class sets ReadOnly back to false.
                        if (sc.Status == ServiceControllerStatus.Running)
                        {
                            userNameTextBox.ReadOnly = true;
                            passwordTextBox.ReadOnly = true;
                            confirmPasswordTextBox.ReadOnly = true;
                        }
                        return true;
                    }
                }
                // False is returned both when no service matches and, in the catch, when
                // enumeration throws, so a caller cannot tell the two cases apart.
                return false;
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "IsServiceInstalled", ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Checks whether the services are installed or not
        /// </summary>
        private void CheckServices()
        {
            try
            {
                // Called only for the read-only side effect on the credential boxes; the bool
                // result is discarded.
                IsServiceInstalled(serviceName);
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "CheckServices", ex.Message);
            }
        }

        /// <summary>
        /// Escapes a value for use inside a quoted WQL string literal
        /// </summary>
        private static string EscapeWql(string value)
        {
            // Backslashes are doubled before quotes are escaped so the backslash added for a quote
            // is not doubled again: a'b\c becomes a\'b\\c. Null passes through unchanged.
            return value == null ? null : value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        /// <summary>
        /// Loads the service details
        /// </summary>
        private void LoadServiceDetails()
        {
            ServiceController service = null;
            try
            {
                SelectQuery query = new SelectQuery(string.Format("select name,status,startname from Win32_Service where name = '{0}'", EscapeWql(serviceName)));
                Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, query.QueryString);
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);

                // The body runs once for each WMI row matching the name. With no match the UI
                // keeps its designer defaults: "Not Connected" and both buttons enabled.
                foreach (ManagementObject service1 in searcher.Get())
                {
                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName);
                    object userObj = service1.GetPropertyValue("startname");
                    if (userObj != null)
                    {
                        // The built-in LocalSystem account is shown as an empty user name.
                        if (userObj.ToString() == "LocalSystem")
                        {
                            userNameTextBox.Text = "";
                        }
                        else
                        {
                            userNameTextBox.Text = userObj.ToString();
                        }
                        try
                        {
                            // Looks up the saved profile for the logon account. A missing profile
                            // or a failed cast is only logged, so the boxes keep whatever
                            // LoadPortDetails put there or the designer text "storedCredentials".
                            NetworkCredential cred = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(userObj.ToString());
                            passwordTextBox.Text = cred.Password;
                            confirmPasswordTextBox.Text = cred.Password;
                        }
                        catch (Exception ex)
                        {
                            Log.WriteLog(LogLevel.Exception, "LoadServiceDetails", "Password", new string[] { ex.Message });
                        }

                    }

                    // The running state comes from a fresh ServiceController and not from the
                    // status column of the WMI row.
                    service = new ServiceController(serviceName);
                    if (service.Status == ServiceControllerStatus.Running)
                    {
                        // Running state: tick images, Start disabled, Stop enabled, charts shown.
                        // SetValues then starts the counters and the timer.
                        loadingImage.Visible = true;
                        startButton.Enabled = false;
                        stopButton.Enabled = true;
                        lineChart.Visible = true;
                        memoryChart.Visible = true;
                        splitContainer.Visible = true;
                        statusLabel.Text = "Running";
                        memoryTextPanel.Visible = true;
                        loadingImage.Image = Properties.Resources.tick;
                        ConnectionStatusLabel.Text = "Running";
                        pictureBox.Image = Properties.Resources.bTick;

                        SetValues();
                    }
                    else
                    {
                        // Not-running state: empty metric boxes, charts hidden, and the status
                        // label shows the enum name, for example "Stopped" or "StartPending".
                        loadingImage.Visible = false;
                        pictureBox.Image = Properties.Resources.bCross;
                        ConnectionStatusLabel.Text = "Not Connected";
                        startButton.Enabled = true;

                        cpuUsagetext.Text = "";
                        memoryTextbox.Text = "";
                        stopButton.Enabled = false;
                        memoryTextPanel.Visible = false;
                        lineChart.Visible = false;
                        memoryChart.Visible = false;
                        splitContainer.Visible = false;
                        statusLabel.Text = service.Status.ToString();
                    }
                    service.Refresh();
                }
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "LoadServiceDetails", ex.Message);
            }
        }
        /// <summary>
        /// Loads the ports
        /// </summary>
        private void LoadPortDetails()
        {
            try
            {
                AgentSettings agentSettingsDetails = null;
                // LoadPortDetails and ChangePortServices build this folder path the same way, so
                // the two must stay identical or the settings file written on start will not be
                // read on load.
                string appDataFolder = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service");
                Log.WriteLog(LogLevel.Information, "LoadPortDetails", appDataFolder);

                // The folder is created even though this method only reads from it.
                if (!Directory.Exists(appDataFolder))
                {
                    Directory.CreateDirectory(appDataFolder);
                }
                if (File.Exists(appDataFolder + "\\" + "AgentSettings.xml"))
                {
                    // A missing file or a null result from deserializing leaves the port and
                    // server boxes empty.
                    agentSettingsDetails = Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Deserialize(appDataFolder + "\\" + "AgentSettings.xml");
                    if (agentSettingsDetails != null)
                    {
                        string portdetailsFromSettingsFile = agentSettingsDetails.PortNumber;
                        portNumberTextBox.Text = portdetailsFromSettingsFile;
                        string serverdetailsFromSettingsFile = agentSettingsDetails.AgentName;
                        serverNameTextBox.Text = serverdetailsFromSettingsFile;
                        try
                        {
                            // Loads the password saved for the user in the settings file.
                            // LoadServiceDetails runs afterwards and overwrites the boxes with the
                            // service account's profile when that lookup succeeds.
                            NetworkCredential cred = (NetworkCredential)ProfileManagerBase.GetNetworkCredential(agentSettingsDetails.UserName);
                            passwordTextBox.Text = cred.Password;
                            confirmPasswordTextBox.Text = cred.Password;
                        }
                        catch (Exception ex)
                        {
                            Log.WriteLog(LogLevel.Exception, "LoadPortDetails", "Password", new string[] { ex.Message });
                        }
                    }
                }
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "LoadPortDetails", ex.Message);
            }
        }

        /// <summary>
        /// Change the name and port details
        /// </summary>
        private void ChangePortServices(string userName)
        {
            // Rewrites the whole settings file. AgentName is always the local machine name and not
            // the server box, and the port text is stored as typed with no checking. Failures are
            // only logged, so StartServices continues either way.
            try
            {
                string appDataFolder = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service");
                Log.WriteLog(LogLevel.Information, "ChangePortServices", appDataFolder);

                string portDetails = portNumberTextBox.Text;
                string server = Environment.MachineName;
                AgentSettings agentDetails = new AgentSettings();
                Log.WriteLog(LogLevel.Information, "ChangePortServices", "settings created");
                agentDetails.AgentName = server;
                agentDetails.PortNumber = portDetails;
                agentDetails.UserName = userName;
                if (!Directory.Exists(appDataFolder))
                {
                    Directory.CreateDirectory(appDataFolder);
                }
                Log.WriteLog(LogLevel.Information, "ChangePortServices", appDataFolder, "Directory created");
                Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Serialize(agentDetails, appDataFolder + "\\" + "AgentSettings.xml");
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "ChangePortServices", ex.Message);
            }
        }

        /// <summary>
        /// Static ProductDetails that supplies the log folder, short name and version used by every
        /// Log.WriteLog call in this class.
        /// </summary>
        private static ProductDetails Logger = new ProductDetails();
        /// <summary>
        /// Returns true only if the log folder was created and the path registered. Any exception
        /// is swallowed and false returned, and the constructor ignores the result.
        /// </summary>
        static bool InitializeLogPath()
        {
            bool isSuccess = false;
            try
            {
                Dictionary<string, string> logOptions = new Dictionary<string, string>();
                logOptions.Add("Name", Logger.ShortName);
                logOptions.Add("Version", Logger.Version);
                Directory.CreateDirectory(Logger.LogFilePath);
                Log.SetLogPath(Logger.LogFilePath, Logger.ShortName, logOptions);

                isSuccess = true;
            }
            catch
            {
            }
            return isSuccess;
        }
        private void AgentConsole_Load(object sender, EventArgs e)
        {
            try
            {

                // If this call throws, the catch skips everything below, so the input boxes stay
                // hidden and no settings or service state are loaded.
                EvalChecker.CheckEval(false, true, Properties.Resources.DockitSPM, true);
                serverNameTextBox.Visible = true;
                portNumberTextBox.Visible = true;
                userNameTextBox.Visible = true;
                passwordTextBox.Visible = true;
                confirmPasswordTextBox.Visible = true;
                cpuUsagetext.Visible = true;
                memoryTextbox.Visible = true;
                // Order matters: the saved settings fill the boxes first, then the service's
                // actual logon account and its credentials replace them where found.
                LoadPortDetails();
                LoadServiceDetails();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "AgentConsole_Load", ex.Message);
            }
        }

        /// <summary>
        /// Changes the service's logon account to the typed user name and password
        /// </summary>
        private void ChangeServiceAccount()
        {
            try
            {
                string oldPwd = passwordTextBox.Text;
                string confirmPwd = confirmPasswordTextBox.Text;
                string userName = userNameTextBox.Text;
                // The account is changed only when both password boxes match exactly; otherwise a
                // message box reports the mismatch.
                if (oldPwd == confirmPwd)
                {

                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, "change service started");
                    string queryString = string.Format("select name, startname from Win32_Service where name = '{0}'", EscapeWql(serviceName));
                    SelectQuery query = new SelectQuery(queryString);
                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, query.QueryString);

                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);


                    foreach (ManagementObject service in searcher.Get())
                    {
                        Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName);
                        // Argument order of the WMI Win32_Service.Change method: index 6 is
                        // StartName and index 7 is StartPassword. The null entries leave display
                        // name, path, type, error control, start mode, desktop interaction and
                        // dependencies unchanged.
                        object[] parameters = new object[] { null, null, null, null, null, null, userName, oldPwd, null, null, null };
                        service.InvokeMethod("Change", parameters);
                    }
                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, "change service finished");
                }
                else
                {
                    MessageBox.Show("password mismatch");
                }
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "CheckServices", ex.Message);
            }
        }

        /// <summary>
        /// Starts the services.
        /// </summary>
        private void StartServices()
        {
            try
            {
                string userName = userNameTextBox.Text;
                string oldPwd = passwordTextBox.Text;
                string confirmPwd = confirmPasswordTextBox.Text;
                // Settings are saved before the password check, so the file is rewritten even when
                // the passwords do not match.
                ChangePortServices(userName);
                if (oldPwd == confirmPwd)
                {

                    loadingImage.Visible = true;
                    statusLabel.Visible = true;
                    statusLabel.Text = "Configuring services";

                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, "change service started");
                    ServiceController sc1 = new ServiceController(serviceName, Environment.MachineName);
                    Log.WriteLog(LogLevel.Information, Logger.LogFilePath, Logger.ShortName, sc1.ServiceName);
                    // When the confirm box still holds "storedCredentials", the designer's initial
                    // text, neither block runs. The account is not changed and the service is not
                    // started, leaving "Configuring services" and the loading image showing.
                    if (confirmPwd != "storedCredentials")
                    {
                    // SERVICE_NO_CHANGE (uint.MaxValue) keeps the service type, start type and
                    // error control. The nulls and IntPtr.Zero keep path, load order group, tag
                    // and dependencies, so only the account fields are passed on.
                    if (ChangeServiceConfig(sc1.ServiceHandle, SERVICE_NO_CHANGE, SERVICE_NO_CHANGE, SERVICE_NO_CHANGE, null, null, IntPtr.Zero, null, userNameTextBox.Text, passwordTextBox.Text, null))
                    {

                            statusLabel.Text = "service started";
                            // ServiceController.Start throws InvalidOperationException when the
                            // service cannot be started; the first catch below turns that into a
                            // message box.
                            sc1.Start();
                            statusLabel.Text = "Starting";
                            // WaitForStatus throws if the service does not report Running within
                            // the timeout, so the UI thread is not blocked indefinitely.
                            sc1.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));

                            sc1.Dispose();

                            statusLabel.Text = "Running";
                            ConnectionStatusLabel.Text = "Running";
                            pictureBox.Image = Properties.Resources.bTick;
                            memoryTextPanel.Visible = true;
                            try
                            {
                                // Saves the user name and password as a profile only after a
                                // successful start. LoadServiceDetails and LoadPortDetails read
                                // them back through GetNetworkCredential. A failure here is only
                                // logged.
                                ProfileManagerBase.AddProfile(userName, oldPwd);
                            }
                            catch (Exception ex)
                            {
                                Log.WriteLog(LogLevel.Exception, "AgentConsole", "StartServices", new string[] { ex.Message });
                            }
                            lineChart.Visible = true;
                            memoryChart.Visible = true;
                            splitContainer.Visible = true;
                            loadingImage.Visible = false;
                            // Starts the performance counters and refreshTimer for the service
                            // that just came up.
                            SetValues();

                            startButton.Enabled = false;
                            stopButton.Enabled = true;
                    }
                    else
                    {

                            // Reached when ChangeServiceConfig returns false. The service is
                            // stopped only if it reports CanStop, without waiting, and the UI is
                            // reset to the not-connected state.
                            statusLabel.Text = "service started with some errors";



                            if (sc1.CanStop)
                            {
                                sc1.Stop();
                            }

                            statusLabel.Text = "Stopped";
                            sc1.Dispose();
                            pictureBox.Image = Properties.Resources.bCross;
                            ConnectionStatusLabel.Text = "Not Connected";
                            loadingImage.Visible = false;
                            memoryTextPanel.Visible = false;
                            lineChart.Visible = false;
                            memoryChart.Visible = false;
                            splitContainer.Visible = false;
                            startButton.Enabled = true;
                            stopButton.Enabled = false;
                        }
                    }
                }
                else
                {
                    MessageBox.Show("password mismatch");
                }

            }
            catch (InvalidOperationException ex)
            {

                MessageBox.Show("Unable to start service.Check User Name/ Password and if user is a Farm Administrator.");
                Log.WriteLog(LogLevel.Exception, "startButton_Click", ex.Message);
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "startButton_Click", ex.Message);
            }
        }


        /// <summary>
        /// StartServices handles its own errors. This try is a second guard, so nothing escapes
        /// into the WinForms event loop.
        /// </summary>
        private void startButton_Click(object sender, EventArgs e)
        {
            try
            {
                StartServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "startButton_Click", ex.Message);
            }
        }

        /// <summary>
        /// Stops the services
        /// </summary>
        private void StopServices()
        {
            try
            {
                statusLabel.Text = "stopping service";
                ServiceController sc1 = new ServiceController(serviceName, Environment.MachineName);
                // If the service cannot accept a stop and is not already stopped, for example
                // while StartPending, the current status is shown and the method returns without
                // waiting. An already stopped service falls through to the UI reset.
                if (sc1.CanStop)
                {
                    sc1.Stop();
                }
                else if (sc1.Status != ServiceControllerStatus.Stopped)
                {
                    statusLabel.Text = sc1.Status.ToString();
                    return;
                }
                statusLabel.Text = "service stopped";
                // Stop is requested only when the service allows it, and the wait runs only after
                // a stop was sent or when the service is already stopped. This wait has no timeout,
                // so it blocks the UI thread until the service reports Stopped.
                sc1.WaitForStatus(ServiceControllerStatus.Stopped);

                // refreshTimer is not touched here, so ticks keep running. Once the service
                // process is gone, counter reads throw and the tick's catch empties the CPU and
                // memory boxes.
                loadingImage.Visible = false;
                statusLabel.Visible = true;
                pictureBox.Image = Properties.Resources.bCross;
                ConnectionStatusLabel.Text = "Not Connected";
                stopButton.Enabled = false;
                splitContainer.Visible = false;
                startButton.Enabled = true;
                memoryTextPanel.Visible = false;
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "StopServices", ex.Message);
            }
        }

        private void stopButton_Click(object sender, EventArgs e)
        {
            try
            {
                StopServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "stopButton_Click", ex.Message);
            }
        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Menu handlers that reuse StopServices, StartServices and Close with their own log
        /// labels. None of them is wired up in InitializeComponent.
        /// </summary>
        private void stopServiceToolStripMenuItem2_Click(object sender, EventArgs e)
        {
            try
            {
                StopServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "aboutToolStripMenuItem2_Click", ex.Message);
            }
        }

        private void startServiceToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                StartServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "startServiceToolStripMenuItem_Click", ex.Message);
            }
        }

        private void stopServiceToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                StopServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "stopServiceToolStripMenuItem_Click", ex.Message);
            }
        }


        /// <summary>
        /// Typing in the port box disables Start until focus leaves the box, which re-enables it in
        /// portNumberTextBox_Leave.
        /// </summary>
        private void portNumberTextBox_TextChanged(object sender, EventArgs e)
        {
            startButton.Enabled = false;
        }


        private void portNumberTextBox_Leave(object sender, EventArgs e)
        {
            startButton.Enabled = true;
        }

        private void refreshTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                // Drops the oldest sample when 60 are already held, so after the Add below the
                // count stays at 60: 60, then 59, then 60 again.
                if (cpuHistory.Count > 59)
                {
                    cpuHistory.RemoveAt(0);
                }
                if (memoryHistory.Count > 59)
                {
                    memoryHistory.RemoveAt(0);
                }

                if (CpuCounter != null)
                {
                    // A process "% Processor Time" value can exceed 100 on multi-core hosts.
                    // Dividing by ProcessorCount gives a share of the whole machine, and integer
                    // division truncates: 250 on 4 processors gives 62. The first NextValue on
                    // such a rate counter returns 0.
                    int processCpuUsage = Convert.ToInt32(CpuCounter.NextValue());
                    cpuUsagetext.Text = (processCpuUsage / System.Environment.ProcessorCount).ToString() + " %";
                    cpuHistory.Add((processCpuUsage / System.Environment.ProcessorCount));
                }
                if (MemoryCounter != null)
                {
                    // "Working Set - Private" is in bytes. 524288000 bytes shows as 500 in the
                    // text box (MB), and the history stores 500 / 1024 ≈ 0.488 GB.
                    double memUsage = MemoryCounter.NextValue() / (1024 * 1024);
                    memoryTextbox.Text = memUsage.ToString();
                    memoryHistory.Add((memUsage / 1024));

                }

                // Both charts are rebuilt from the full histories on every tick, not appended to.
                InitializeChart();
            }
            catch (Exception ex)
            {
                // On any failure the boxes are emptied, while samples already added to the
                // histories on this tick are kept.
                cpuUsagetext.Text = "";
                memoryTextbox.Text = "";
                Log.WriteLog(LogLevel.Exception, "timer1_Tick", ex.Message);

            }
        }

        /// <summary>
        /// Removes the previous tick's series before InitializeChart adds new ones. An X interval
        /// of 60 gives one major step across the whole 60-sample window.
        /// </summary>
        private void ChangeChartProperties()
        {
            lineChart.Series.Clear();
            lineChart.ChartAreas[0].AxisX.MajorGrid.LineColor = Color.LightBlue;
            lineChart.ChartAreas[0].AxisY.MajorGrid.LineColor = Color.LightBlue;
            lineChart.ChartAreas[0].AxisX.Interval = 60;

            lineChart.ChartAreas[0].AxisX.LineColor = Color.LightBlue;
            lineChart.ChartAreas[0].AxisY.LineColor = Color.LightBlue;

            lineChart.ChartAreas[0].AxisX.IsMarginVisible = false;
            lineChart.ChartAreas[0].AxisY.IsMarginVisible = false;

            memoryChart.Series.Clear();
            memoryChart.ChartAreas[0].AxisX.MajorGrid.LineColor = Color.LightBlue;
            memoryChart.ChartAreas[0].AxisY.MajorGrid.LineColor = Color.LightBlue;
            memoryChart.ChartAreas[0].AxisX.Interval = 60;

            memoryChart.ChartAreas[0].AxisX.LineColor = Color.LightBlue;
            memoryChart.ChartAreas[0].AxisY.LineColor = Color.LightBlue;

            memoryChart.ChartAreas[0].AxisX.IsMarginVisible = false;
            memoryChart.ChartAreas[0].AxisY.IsMarginVisible = false;
        }

        private void SetValues()
        {
            try
            {
                // Counter instance names are process names. If the process is missing, reads fail
                // later, in the timer tick.
                CpuCounter = new PerformanceCounter("Process", "% Processor Time", "DockitSPMgrService");
                MemoryCounter = new PerformanceCounter("Process", "Working Set - Private", "DockitSPMgrService");
                // WMI reports TotalVisibleMemorySize in kilobytes. 16777216 KB / 1048576 = 16, and
                // "#.00" with the parse back keeps two decimals, giving 16.00 GB.
                ManagementScope managementScope = new ManagementScope("\\\\" + Environment.MachineName + "\\root\\CIMV2");
                managementScope.Connect();
                ObjectQuery getQuery = new ObjectQuery("SELECT * FROM Win32_OperatingSystem");
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(managementScope, getQuery);
                foreach (ManagementObject mObject in searcher.Get())
                {
                    totalHostMemory = Convert.ToDouble(mObject["TotalVisibleMemorySize"]) / (1024 * 1024);
                    totalHostMemory = Convert.ToDouble(totalHostMemory.ToString("#.00"));
                }

                refreshTimer.Interval = 1000;
                // Any exception above is swallowed silently. The timer is then not enabled by this
                // call, and the counters may be only partly created.
                refreshTimer.Enabled = true;
            }
            catch (Exception)
            {
            }

        }

        /// <summary>
        /// New series objects are created on each tick. Both are named "Series1", which does not
        /// clash because each goes to a different chart. IsXValueIndexed plots points by their
        /// index.
        /// </summary>
        private void InitializeChart()
        {
            ChangeChartProperties();
            Series series1 = new Series
            {
                Name = "Series1",
                Color = Color.Blue,
                IsVisibleInLegend = false,
                IsXValueIndexed = true,
                ChartType = SeriesChartType.SplineArea
            };
            Series series2 = new Series
            {
                Name = "Series1",
                Color = Color.Blue,
                IsVisibleInLegend = false,
                IsXValueIndexed = true,
                ChartType = SeriesChartType.SplineArea
            };
            SetCpuLineChart(series1);
            SetMemoryLineChart(series2);
        }

        private void SetCpuLineChart(Series series1)
        {
            try
            {
                lineChart.Series.Add(series1);

                // The X values run from 0 to Count-1, so the newest sample is always at the right
                // edge. The Y interval of 100 puts the only gridline step at 100%.
                lineChart.ChartAreas[0].AxisX.Title = "60 Seconds";

                lineChart.ChartAreas[0].AxisY.Title = "% Utilization";

                lineChart.ChartAreas[0].AxisY.Interval = 100;


                for (int i = 0; i < cpuHistory.Count; i++)
                {

                    series1.Points.AddXY(i, cpuHistory[i]);

                }
            }
            catch(Exception)
            {
            }
        }

        private void SetMemoryLineChart(Series series1)
        {
            try
            {
                memoryChart.Series.Add(series1);

                memoryChart.ChartAreas[0].AxisX.Title = "60 Seconds";

                memoryChart.ChartAreas[0].AxisY.Title = "Memory Usage(GB)";

                // With the interval equal to host RAM, the Y axis steps once at the machine's
                // total memory in GB.
                memoryChart.ChartAreas[0].AxisY.Interval = totalHostMemory;


                for (int i = 0; i < memoryHistory.Count; i++)
                {

                    series1.Points.AddXY(i, memoryHistory[i]);

                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Runs the same start sequence as the Start button, despite the handler's name.
        /// </summary>
        private void aboutToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                StartServices();
            }
            catch (Exception ex)
            {

                Log.WriteLog(LogLevel.Exception, "aboutToolStripMenuItem_Click", ex.Message);
            }
        }

        private void AgentConsole_FormClosing(object sender, EventArgs e)
        {
            // Same EvalChecker.CheckEval call as on load, except that the final argument is false.
            EvalChecker.CheckEval(false, true, Properties.Resources.DockitSPM, false);
        }

        private void AgentConsole_Paint(object sender, PaintEventArgs e)
        {

        }



        private void AboutBtn_Click(object sender, EventArgs e)
        {
            EvalChecker.ShowAboutDialog(true, Properties.Resources.DockitSPM, false);
        }


        private void HelpBtn_Click(object sender, EventArgs e)
        {
            try
            {
                // Looks for the help PDF next to the running executable. When the file is missing,
                // nothing happens and no message is shown.
                string fullName = Path.Combine(Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName), "Dockit SharePoint Manager Service Console-Help Document.pdf");
                if (File.Exists(fullName))
                {
                    Help.ShowHelp(this, fullName);
                }
            }
            catch (Exception ex)
            {
                Log.WriteLog(LogLevel.Exception, "HelpBtn_Click", ex.Message);
            }
        }

        private void memoryTextbox_TextChanged(object sender, EventArgs e)
        {

        }
        
        /// <summary>
        /// Wired to KeyDown. Pressing Enter in the confirm box calls StartServices directly,
        /// without checking whether the Start button is enabled.
        /// </summary>
        private void confirmPasswordTextBox_KeyPress(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                
                try
                {
                    StartServices();
                }
                catch (Exception ex)
                {

                    Log.WriteLog(LogLevel.Exception, "startButton_Click", ex.Message);
                }
                
            }
            
        }
    }
}
