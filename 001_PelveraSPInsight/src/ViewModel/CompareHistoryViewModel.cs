using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.ViewModel
{
    /// <summary>
    /// DataContext of LiveCompareManageScheduleJob: the run history of the selected compare
    /// task. The list is filled from a worker thread, so changes to it are made under syncLock,
    /// which the binding engine also takes.
    /// </summary>
    public class CompareHistoryViewModel : ViewModelBase
    {
        public readonly object syncLock = new object();

        public CompareHistoryViewModel()
        {
            CompareHistoryCollectionModel = new ObservableCollection<CompareHistoryCollectionModel>();
            BindingOperations.EnableCollectionSynchronization(CompareHistoryCollectionModel, syncLock);
        }

        public ObservableCollection<CompareHistoryCollectionModel> CompareHistoryCollectionModel { get; private set; }
    }
}
