/*
 * Starts a Windows Installer uninstall of the product as the application exits, but only when the
 * wizard's Finish step has set the static flag. If MsiExec cannot be started, it shows a warning
 * and opens the Control Panel's programs applet instead.
 */
using System;
using System.Diagnostics;
using System.Windows;
using Pelvera.Windows.Application.Logging;

namespace TaskCleaner
{
	/// <summary>
	/// Interaction logic for App.xaml
	/// </summary>
	public partial class App : Application
	{
		/// <summary>
		/// Set to true by MainWindow's Finish handler just before it closes the window, and read
		/// once when the application exits.
		/// </summary>
		internal static bool UninstallApplication = false;
		private void Application_Exit(object sender, ExitEventArgs e)
		{
			UninstallProduct();
		}
		private void UninstallProduct()
		{
			if (UninstallApplication)
			{
				try
				{
					// /qr runs the uninstall of the given product code with reduced UI; the call
					// only launches the process and does not wait for it.
					Process.Start("MsiExec.exe", "/uninstall {BCF3EB53-3384-41E1-8822-ECFDFD028FEE} /qr");
				}
				catch (Exception ex)
				{
					MessageBox.Show(" Dockit SharePoint Manager Uninstall Wizard is unable to invoke Windows Installer program to remove Dockit SharePoint Manager application\n\n" + ex.Message + "Please uninstall  Dockit SharePoint Manager application manually using 'Add/Remove programs' applet available in the Control Panel",
						" Dockit SharePoint Manager Uninstall Wizard", MessageBoxButton.OK, MessageBoxImage.Exclamation);
					try
					{
						// Opens the Add/Remove programs applet so the user can uninstall by hand;
						// a failure here is only logged.
						Process.Start("control.exe", "appwiz.cpl");
					}
					catch (Exception controlEx)
					{
						ErrorLog.ActiveErrorLogWriter.WriteToLog("MainWindow", "UninstallSPInsight", controlEx);
					}
				}
			}
		}
	}
}
