/*
 * A small confirmation window that stores Yes or No in Result and then closes itself. Callers read
 * Result after it closes. If it is closed some other way, Result keeps its default value,
 * MessageBoxResult.None.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Pelvera.SPInsight.UserControls {
	/// <summary>
	/// Interaction logic for ConfirmClose.xaml
	/// </summary>
	public partial class ConfirmClose : Window {
		private MessageBoxResult _result;

		public ConfirmClose() {
			InitializeComponent();
			// Focus starts on Yes, so pressing Enter can confirm.
			btnYes.Focus();
		}

		public MessageBoxResult Result {
			get {
				return _result;
			}
			set {
				_result = value;
			}
		}

		private void brdTitle_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) {
			// Lets the user drag the window by its title area.
			this.DragMove();
		}

		private void btnYes_Click(object sender, RoutedEventArgs e) {
			_result = MessageBoxResult.Yes;
			this.Close();
		}

		private void btnNo_Click(object sender, RoutedEventArgs e) {
			_result = MessageBoxResult.No;
			this.Close();
		}
	}
}
