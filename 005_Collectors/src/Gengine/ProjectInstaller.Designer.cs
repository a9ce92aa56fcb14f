using System;
using System.Collections;
using System.Security.AccessControl;
using System.Security.Principal;
using System.IO;
using System.Configuration.Install;
using System.ComponentModel;
using System.ServiceProcess;

namespace Gengine
{
	[RunInstaller(true)]
	public class ProjectInstaller : Installer
	{ 
		
		public ProjectInstaller()
		{
			this.InitializeComponent();
		}

		public override void Install(IDictionary stateSaver)
		{
			try
			{
				string text = base.Context.Parameters["target"];
				string text2 = base.Context.Parameters["appdata"];
				try
				{
					if (text2.StartsWith("\\") && Path.IsPathRooted(text2) && Path.GetPathRoot(text2) == "\\")
					{
						text2 = "\\" + text2;
					}
				}
				catch
				{
				}
				stateSaver.Add("ProgramFiles", text);
				stateSaver.Add("ProgramData", text2);
			}
			catch (Exception ex)
			{
				throw new InstallException(ex.Message);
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
				this.m_data = string.Format("{0}\\{1}\\{2}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera", "Dockit SharePoint Manager Service");
				if (Directory.Exists(this.m_data))
				{
					this.AddDirectorySecurity(this.m_data);
				}
			}
			catch (Exception ex)
			{
				throw new InstallException(ex.Message);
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
				DirectorySecurity accessControl = directoryInfo.GetAccessControl();
				SecurityIdentifier securityIdentifier = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
				FileSystemAccessRule fileSystemAccessRule = new FileSystemAccessRule(securityIdentifier, FileSystemRights.Modify, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);
				accessControl.AddAccessRule(fileSystemAccessRule);
				directoryInfo.SetAccessControl(accessControl);
			}
			catch (Exception)
			{
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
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
			this.serviceInstaller1.ServicesDependedOn = new string[]
			{
				"Tcpip"
			};
			this.serviceInstaller1.StartType = ServiceStartMode.Automatic;
			this.Installers.AddRange(new Installer[]
			{
				this.serviceProcessInstaller1,
				this.serviceInstaller1
			});
		}

		private IContainer components;

		private ServiceProcessInstaller serviceProcessInstaller1;

		private ServiceInstaller serviceInstaller1;

		private string m_data = string.Empty;
	}
}
