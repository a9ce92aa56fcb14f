using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.ViewModel
{
    /// <summary>
    /// DataContext of ManageScheduleJobs: the run history of the selected scheduled task. The
    /// list is filled from a worker thread, so changes to it are made under syncRoot, which the
    /// binding engine also takes.
    /// </summary>
    public class ScheduleHistoryViewModel : ViewModelBase
    {
        public readonly object syncRoot = new object();

        public ScheduleHistoryViewModel()
        {
            HistoryCollectionModel = new ObservableCollection<HistoryCollectionModel>();
            BindingOperations.EnableCollectionSynchronization(HistoryCollectionModel, syncRoot);
        }

        public ObservableCollection<HistoryCollectionModel> HistoryCollectionModel { get; private set; }
    }
}
