// Stands in for IIS's Microsoft.Web.Administration.ServerManager (IIS is a host that is not here).
// The sites are read from an IIS configuration file: the file named by the environment variable
// IIS_APPLICATIONHOST_CONFIG, else %windir%\System32\inetsrv\config\applicationHost.config.
// For OpenRemote(server), a file named "<server>.applicationHost.config" beside it is used first.
// Without a file there are no sites.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed partial class ServerManager : IDisposable
    {
        /// <summary>IIS's default log folder, used when a site and the site defaults name none.</summary>
        private const string DefaultLogDirectory = @"%SystemDrive%\inetpub\logs\LogFiles";

        private ServerManager(string applicationHostConfigurationPath)
        {
            Sites = new SiteCollection(Load(applicationHostConfigurationPath));
        }

        public static ServerManager OpenRemote(string serverName)
        {
            string defaultPath = DefaultConfigPath();
            string remotePath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(defaultPath)), serverName + ".applicationHost.config");
            return new ServerManager(File.Exists(remotePath) ? remotePath : defaultPath);
        }

        public SiteCollection Sites { get; private set; }

        public void Dispose()
        {
        }

        private static string DefaultConfigPath()
        {
            string path = Environment.GetEnvironmentVariable("IIS_APPLICATIONHOST_CONFIG");
            if (!string.IsNullOrEmpty(path))
            {
                return path;
            }
            string windir = Environment.GetEnvironmentVariable("windir") ?? @"C:\Windows";
            return Path.Combine(windir, "System32", "inetsrv", "config", "applicationHost.config");
        }

        private static List<Site> Load(string path)
        {
            List<Site> sites = new List<Site>();
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
            {
                return sites;
            }
            XElement sitesElement = XDocument.Load(path).Descendants("sites").FirstOrDefault();
            if (sitesElement == null)
            {
                return sites;
            }
            string defaultDirectory = LogDirectory(sitesElement.Element("siteDefaults")) ?? DefaultLogDirectory;
            foreach (XElement site in sitesElement.Elements("site"))
            {
                sites.Add(new Site(LogDirectory(site) ?? defaultDirectory));
            }
            return sites;
        }

        private static string LogDirectory(XElement element)
        {
            XElement logFile = element == null ? null : element.Element("logFile");
            return logFile == null ? null : (string)logFile.Attribute("directory");
        }
    }

    public sealed partial class SiteCollection : IEnumerable<Site>
    {
        private readonly List<Site> sites;

        internal SiteCollection(List<Site> sites)
        {
            this.sites = sites;
        }

        public IEnumerator<Site> GetEnumerator() { return sites.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public sealed partial class Site
    {
        internal Site(string logDirectory)
        {
            LogFile = new SiteLogFile(logDirectory);
        }

        public SiteLogFile LogFile { get; private set; }
    }

    public sealed partial class SiteLogFile
    {
        internal SiteLogFile(string directory)
        {
            Directory = directory;
        }

        public string Directory { get; private set; }
    }
}
