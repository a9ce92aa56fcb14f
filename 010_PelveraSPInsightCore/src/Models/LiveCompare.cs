using System.ComponentModel;
using System.Xml.Serialization;

namespace Pelvera.SPInsight.Core.Models
{
    public class LiveCompare
    {
        public BindingList<Snapshot> SnapshotDetails { get; set; }

        public LiveCompare()
        {

        }
    }

    /// <summary>
    /// Raises PropertyChanged whenever IsCompleted is set, so a bound list can refresh the row.
    /// </summary>
    public class Snapshot : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public int JobID { get; set; }

        private void OnPropertyChange()
        {
            // An empty property name tells binding clients that the whole object may have changed.
            var propertyName = "";

            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        private bool _isCompleted;
        public bool IsCompleted
        {
            get
            {
                return _isCompleted;
            }
            set
            {
                _isCompleted = value;
                OnPropertyChange();
            }
        }
    }
}
