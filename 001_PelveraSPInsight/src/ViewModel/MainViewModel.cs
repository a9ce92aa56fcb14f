using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.ViewModel
{
    /// <summary>
    /// DataContext of SelectSiteCollection and ShowListView: the site collections shown. The list
    /// is filled from a worker thread, so changes to it are made under one lock (read under two
    /// names by its callers), which the binding engine also takes.
    /// </summary>
    public class MainViewModel : ViewModelBase
    {
        public readonly object _lockLoadSites = new object();

        public MainViewModel()
        {
            SiteCollectionModel = new ObservableCollection<SiteCollectionModel>();
            BindingOperations.EnableCollectionSynchronization(SiteCollectionModel, _lockLoadSites);
        }

        public object SiteCollectionLock
        {
            get { return _lockLoadSites; }
        }

        public ObservableCollection<SiteCollectionModel> SiteCollectionModel { get; private set; }
    }
}
