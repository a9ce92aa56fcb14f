using System.Windows;
using System.Windows.Controls;

namespace TaskCleaner.Pages
{
	/// <summary>
	/// Interaction logic for CleanupOptions.xaml
	/// </summary>
	public partial class CleanupOptions : Page
	{
		/// <summary>
		/// Holds the three option checkboxes that MainWindow reads by name on Next and Finish.
		/// </summary>
		public CleanupOptions()
		{
			InitializeComponent();
		}
	}
}
