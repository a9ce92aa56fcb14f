/*
 * Brings up the agent service in a fixed chain: open the service log, confirm the SharePoint
 * content service is reachable, then load or create the agent settings and open a WCF ServiceHost
 * for BroadcastService on a net.tcp address built from their port. Each step returns a flag and
 * Start stops at the first false, so later steps never run without the log opened. State is shared
 * through static fields: the product details built in the static constructor, the chosen service
 * URI and the loaded settings.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Security.Principal;
using Microsoft.SharePoint.Administration;
using System.Windows.Forms;
using System.IO;
using BririVan.Models;
using BririVan;

namespace BririVan.Core
{
    public sealed partial class ServiceInitializer
    {
        private static ProductDetails product;
        private static Uri serviceUri;
        public static int portNumber = 0;
        public static AgentSettings _settings = null;
        /// <summary>
        /// Order matters: every later step writes through ErrorLogger.Current(), which needs the
        /// log opened by InitializeLogger first. Returns true only after all three steps succeed.
        /// </summary>
        internal static bool Start()
        {
            if (InitializeLogger())
            {
                if (EnsureDependenciesAvailability())
                {
                    if (EnsurePortSettings())
                    {
                        requestManager = new AgentCore.ReportRequestManager();
                        ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "Start", new string[] { "Agent service is ready" });
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Creates the log folder if needed and opens the service log with a Name and Version
        /// header. Any exception is swallowed and reported only as false, since no log exists yet
        /// to record it.
        /// </summary>
        private static bool InitializeLogger()
        {
            bool flag = false;
            try
            {
                Dictionary<string, string> dictionary = new Dictionary<string, string>();
                dictionary.Add("Name", product.ShortName);
                dictionary.Add("Version", product.Version);
                Directory.CreateDirectory(product.LogFilePath);
                ErrorLogHost.ErrorLogger.OpenServiceLog(product.LogFilePath, product.ShortName, dictionary);
                flag = true;
            }
            catch
            {
            }
            return flag;
        }
        private static bool EnsureDependenciesAvailability()
        {
            bool flag = false;
            try
            {
                // Availability means the farm's content service object is non-null; a call that
                // throws counts as unavailable.
                flag = SPWebService.ContentService != null;
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "EnsureDependenciesAvailability", new string[] { flag ? "Content service mounted" : "No content service available" });
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "EnsureDependenciesAvailability", new string[] { "Content service mounted failed", ex.Message });
            }
            return flag;
        }
        /// <summary>
        /// Reads AgentSettings.xml from a product folder under the common application data folder.
        /// On first run it builds defaults (machine name, port 8733) and writes them there, so
        /// later starts read the same file. On an exception the current value of _settings is
        /// returned, which can be null.
        /// </summary>
        private static AgentSettings LoadAgentSettings()
        {
            try
            {
                string defaultPort = "";
                string propertyPath = string.Format(@"{0}\Pelvera\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Application.ProductName);
                if (File.Exists(propertyPath + @"\AgentSettings.xml"))
                {
                    _settings = Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Deserialize(propertyPath + @"\AgentSettings.xml");
                    return _settings;
                }
                else
                {
                    defaultPort = "8733";
                    string agentName = Environment.MachineName;
                    _settings = new AgentSettings();
                    _settings.AgentName = agentName;
                    _settings.PortNumber = defaultPort;
                    if (!Directory.Exists(propertyPath))
                        Directory.CreateDirectory(propertyPath);
                    Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Serialize(_settings, propertyPath + @"\AgentSettings.xml");
                    return _settings;
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "EnsureDependenciesAvailability", new string[] { "Content service mounted failed", ex.Message });
                return _settings;
            }
        }
        private static bool EnsurePortSettings()
        {
            bool flag = false;
            // portNumber is logged for reference only; the address below uses the port from the
            // settings.
            ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "EnsurePortSettings", new string[] { portNumber.ToString() });
            AgentSettings settings = LoadAgentSettings();
            ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "EnsurePortSettings", new string[] { settings != null ? settings.PortNumber.ToString() : "" });
            if (settings != null)
            {
                serviceUri = new Uri(string.Format("net.tcp://localhost:{0}/BroadcastService/", settings.PortNumber));
            }
            else
            {
                serviceUri = new Uri("net.tcp://localhost:8733/BroadcastService/");
            }
            try
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "ActivateBroadCastService", new string[] { "Activating service", serviceUri.AbsoluteUri });
                System.ServiceModel.ServiceHost host = new System.ServiceModel.ServiceHost(typeof(BroadcastService), serviceUri);
                // Opening the host can throw, for instance when the port is already in use; that
                // is logged with the URI and the method returns false.
                host.Open();
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "ActivateBroadCastService", new string[] { "Agent service is now ready" });
                flag = true;
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("ServiceInitializer", "ActivateBroadCastService", new string[] { "Agent service failed to load", serviceUri.AbsoluteUri, ex.Message });
            }
            return flag;
        }
        /// <summary>
        /// Runs before any static member is used, so product is ready when InitializeLogger reads
        /// it.
        /// </summary>
        static ServiceInitializer()
        {
            product = new ProductDetails();
            requestManager = null;
            serviceUri = null;
        }
    }
}
