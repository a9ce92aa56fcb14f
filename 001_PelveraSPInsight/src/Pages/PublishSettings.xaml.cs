/*
 * Lets the user edit and save the e-mail server and sender address held in an ExportSettings
 * object. Page_Loaded calls Load, which fills the two text boxes from an existing instance or
 * obtains one through CreateInstance(true). SaveButton_Click first hides earlier error markers,
 * then runs IsFieldsFilled, and calls Save only when that passes; Save writes the trimmed text
 * back and shows both check marks. The GotFocus handlers hide the error panel and check marks
 * again, so each edit starts with no markers. Exceptions in these steps are written to the error
 * log instead of being thrown.
 */
using System;
using System.Net.Mail;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Forms;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using Pelvera.SharePoint.Remoting;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.UI;
using System.Text.RegularExpressions;

namespace Pelvera.SPInsight.Pages
{
	/// <summary>
	/// Interaction logic for PublishSettings.xaml
	/// </summary>
	public partial class PublishSettings : System.Windows.Controls.Page
	{
		/// <summary>
		/// Set only by the first constructor and read by btnReset_Click to switch the parent tab
		/// control.
		/// </summary>
		private Settings settings;
		private System.Windows.Controls.Primitives.Popup sendToEmailPopUp;
		private SendMail sendMailPage;
		/// <summary>
		/// Filled by Load or by SaveButton_Click; Save reads it without a null check.
		/// </summary>
		private ExportSettings exportSetting;

		public PublishSettings(Settings setting)
		{
			this.InitializeComponent();
			this.settings = setting;
		}
		public PublishSettings(Popup popup, SendMail sendMail)
		{
			this.InitializeComponent();
			this.sendToEmailPopUp = popup;
			this.sendMailPage = sendMail;
		}

		/// <summary>
		/// If exportSetting is null the first assignment throws, the exception is logged, and the
		/// check marks stay hidden.
		/// </summary>
		private void Save()
		{
			try
			{
				exportSetting.exportSettings.EmailServer = txtEmailServer.Text.Trim();
				exportSetting.exportSettings.EmailAddress = txtFrom.Text.Trim();
				exportSetting.Save();
				imgEmailServerCheckCompleted.Visibility = Visibility.Visible;
				imgEmailAddressCheckCompleted.Visibility = Visibility.Visible;

			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "save", ex.Message);
			}
		}

		private void SaveButton_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				lbkEmailServerRequiredField.Visibility = Visibility.Collapsed;
				bTxtEmailServer.Visibility = Visibility.Collapsed;
				btnFrom.Visibility = Visibility.Collapsed;
				// Restores the label text, because IsFieldsFilled may have changed it on an
				// earlier click.
				lbkFromReqiuredField.Text = "From Address must be a valid e-mail address    ";
				lbkFromReqiuredField.Visibility = Visibility.Collapsed;
				if (IsFieldsFilled() == true)
				{
					string filePath = TaskManagerBase.ConfigFolderPath;
					if (!string.IsNullOrEmpty(txtEmailServer.Text))
					{
						// An instance already obtained by Load is reused; otherwise one is
						// obtained through CreateInstance(true) before saving.
						if (exportSetting != null)
						{
							Save();
						}
						else
						{
							exportSetting = new Pelvera.SPInsight.Core.Models.ExportSettings(filePath);
							exportSetting = ExportSettings.CreateInstance(true);
							Save();
						}
					}
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "SaveButton_Click", ex.Message);
			}
		}
		/// <summary>
		/// The checks run in order: server, then sender, then sender format. The first failure
		/// shows its own marker and returns false, so one click flags at most one field. For
		/// example, a server value of "   " trims to empty and only the server marker appears.
		/// </summary>
		private bool IsFieldsFilled()
		{
			try
			{
				if (txtEmailServer.Text.Trim() == "")
				{
					pnlEmailServerRequired.Visibility = Visibility.Visible;
					bTxtEmailServer.Visibility = Visibility.Visible;
					lbkEmailServerRequiredField.Visibility = Visibility.Visible;
					return false;
				}
				if (txtFrom.Text.Trim() == "")
				{
					pnlFromRequired.Visibility = Visibility.Visible;
					this.Visibility = Visibility.Visible;
					btnFrom.Visibility = Visibility.Visible;
					lbkFromReqiuredField.Visibility = Visibility.Visible;
					return false;
				}
				Regex myRegularExpression = new Regex(@"\s*\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*\s*");
				bool isEmailValid = myRegularExpression.IsMatch(txtFrom.Text);
				if (!isEmailValid)
				{
					pnlFromRequired.Visibility = Visibility.Visible;
					btnFrom.Visibility = Visibility.Visible;
					lbkFromReqiuredField.Visibility = Visibility.Visible;
					lbkFromReqiuredField.Text = "From Address must be a valid e-mail address";
					return false;
				}

				return true;
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "Validate", ex.Message);
				return false;
			}
		}
		private void ExportURLBrowse_Click(object sender, RoutedEventArgs e)
		{
			try
			{
				FolderBrowserDialog dialog = new FolderBrowserDialog();
				DialogResult result = dialog.ShowDialog();
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "ExportURLBrowse_Click", ex.Message);
			}
		}

		/// <summary>
		/// CreateInstance(false) is tried first; when it returns null the static path is set to the
		/// config folder before CreateInstance(true) is called.
		/// </summary>
		private void Load()
		{
			try
			{
				string filePath = TaskManagerBase.ConfigFolderPath;
				exportSetting = ExportSettings.CreateInstance(false);
				if (exportSetting != null)
				{
					txtEmailServer.Text = exportSetting.exportSettings.EmailServer;
					txtFrom.Text = exportSetting.exportSettings.EmailAddress;

				}
				else
				{
					Pelvera.SPInsight.Core.Models.ExportSettings._filePath = filePath;
					exportSetting = ExportSettings.CreateInstance(true);
				}
			}
			catch (Exception ex)
			{
				ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishSettings", "Load", ex.Message);
			}
		}

		private void Page_Loaded(object sender, RoutedEventArgs e)
		{
			Load();
		}
		private void btnReset_Click(object sender, RoutedEventArgs e)
		{
			settings.TabSettings.SelectedIndex = 0;
		}

		/// <summary>
		/// Clearing the check marks on focus keeps them from staying visible after the saved values
		/// are edited.
		/// </summary>
		private void txtEmailServer_GotFocus(object sender, RoutedEventArgs e)
		{
			pnlEmailServerRequired.Visibility = Visibility.Collapsed;
			imgEmailServerCheckCompleted.Visibility = Visibility.Collapsed;
			imgEmailAddressCheckCompleted.Visibility = Visibility.Collapsed;
		}

		private void txtFrom_GotFocus(object sender, RoutedEventArgs e)
		{
			pnlFromRequired.Visibility = Visibility.Collapsed;
			imgEmailServerCheckCompleted.Visibility = Visibility.Collapsed;
			imgEmailAddressCheckCompleted.Visibility = Visibility.Collapsed;
		}
	}
}
