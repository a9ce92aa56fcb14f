/*
 * When the window's DataContext is a MainViewModel, this fills that view model's
 * SiteCollectionModel collection with 200,000 generated records on a thread-pool task. It holds
 * SiteCollectionLock for the whole loop, so other code that locks the same object waits until
 * every record has been added.
 */
using System.Threading.Tasks;
using System.Windows;
using Pelvera.SPInsight.ViewModel;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// Interaction logic for ShowListView.xaml
    /// </summary>
    public partial class ShowListView : Window
    {
        public ShowListView()
        {
            InitializeComponent();
        }

        private void ShowListView_Loaded(object sender, RoutedEventArgs e)
        {
            ShowListViewCollection();
        }

        private void ShowListViewCollection()
        {
            var mainViewModel = DataContext as MainViewModel;
            // Without a MainViewModel there is no collection or lock to use, so nothing is
            // generated.
            if (mainViewModel == null)
                return;

            Task.Run(() =>
                {
                    lock (mainViewModel.SiteCollectionLock)
                    {
                        for (int i = 0; i < 200000; i++)
                        {
                            var objSiteCollection = new SiteCollectionModel();

                            // Each field ends with the loop index, so record i=5 gets a URL ending
                            // in 5 and a used-quota string of "5".
                            objSiteCollection.URL = "https://intranet.example" + i;
                            objSiteCollection.Title = "Smoke" + i;
                            objSiteCollection.UserName = "demo\\spadmin" + i;
                            objSiteCollection.SiteCollectionContentDB = "WSS_Content_Demo_Db" + i;
                            objSiteCollection.SiteCollectionQuota = "No Quoto" + i;
                            objSiteCollection.SiteCollectionUsedQuota = i.ToString();

                            mainViewModel.SiteCollectionModel.Add(objSiteCollection);
                        }
                    }
                }
            );
        }
    }
}
