using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.ViewModel
{
    /// <summary>
    /// DataContext of the Change Site Collection dialog: the site collections of the connected
    /// web application. The list is filled from a worker thread, so changes to it are made under
    /// syncLock, which the binding engine also takes.
    /// </summary>
    public class ChangeSiteCollectionViewModel : ViewModelBase
    {
        public readonly object syncLock = new object();

        public ChangeSiteCollectionViewModel()
        {
            SiteCollectionModel = new ObservableCollection<ChangeSiteCollectionModel>();
            BindingOperations.EnableCollectionSynchronization(SiteCollectionModel, syncLock);
        }

        public ObservableCollection<ChangeSiteCollectionModel> SiteCollectionModel { get; private set; }
    }
}
