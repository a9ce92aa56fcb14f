namespace BririVan
{
    using System;
    using System.Collections;
    using System.ComponentModel;
    using System.Configuration.Install;
    using System.IO;
    using System.Security.Principal;
    using System.ServiceProcess;
    using System.Collections.Generic;
    using Microsoft.Win32;
    using System.Security.Cryptography;
    using System.Security.AccessControl;    

    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components;
        private string commonSettingsFile = String.Empty;
        private ServiceProcessInstaller serviceProcessInstaller1;
        public ServiceInstaller serviceInstaller1;
        
        public ProjectInstaller()
        {
            this.InitializeComponent();
        }

        public override void Install(IDictionary stateSaver)
        {
            try
            {
                string programDataFolderPath = base.Context.Parameters["target"];
                string mainConfigurationFolder = base.Context.Parameters["appdata"];
                try
                {
                    if(mainConfigurationFolder.StartsWith("\\") 
                        && System.IO.Path.IsPathRooted(mainConfigurationFolder)
                        && System.IO.Path.GetPathRoot(mainConfigurationFolder) == "\\")
                    {
                        mainConfigurationFolder = "\\" + mainConfigurationFolder;
                    }
                }
                catch 
                {                
                }
                stateSaver.Add("ProgramFiles", programDataFolderPath);
                stateSaver.Add("ProgramData", mainConfigurationFolder);
            }
            catch (Exception exception)
            {
                throw new InstallException(exception.Message);
            }
            finally
            {
                base.Install(stateSaver);
            }
        }

        public override void Commit(IDictionary savedState)
        {
            try
            {
                commonSettingsFile = string.Format("{0}\\{1}\\{2}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "Dockit SharePoint Manager Service");
                if (Directory.Exists(commonSettingsFile))
                {
                    AddDirectorySecurity(commonSettingsFile);
                }
            }
            catch (Exception exception)
            {
                throw new InstallException(exception.Message);
            }
            finally
            {
                base.Commit(savedState);
            }
        }

        public override void Rollback(IDictionary savedState)
        {
            base.Rollback(savedState);
        }

        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);
        }

        public void AddDirectorySecurity(string folderPath)
        {
            try
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(folderPath);
                DirectorySecurity directorySecurity = directoryInfo.GetAccessControl();
                FileSystemAccessRule accessRule = new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null),
                    FileSystemRights.Modify, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);
                directorySecurity.AddAccessRule(accessRule);
                directoryInfo.SetAccessControl(directorySecurity);
            }
            catch (Exception)
            {
                
            }           
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.serviceProcessInstaller1 = new ServiceProcessInstaller();
            this.serviceInstaller1 = new ServiceInstaller();
            this.serviceProcessInstaller1.Account = ServiceAccount.LocalSystem;
            this.serviceProcessInstaller1.Password = null;
            this.serviceProcessInstaller1.Username = null;
            this.serviceInstaller1.DisplayName = "Dockit SharePoint Manager Service";
            this.serviceInstaller1.ServiceName = "DockitSPMgrService";
            this.serviceInstaller1.ServicesDependedOn = new string[] { "Tcpip" };
            this.serviceInstaller1.StartType = ServiceStartMode.Automatic;
            this.Installers.AddRange(new Installer[] { this.serviceProcessInstaller1, this.serviceInstaller1 });            
        }        
    }
}
