using System.Collections.Generic;
using System.ComponentModel;

namespace Pelvera.SPInsight.Models
{
    /// <summary>
    /// One node of the snapshot component tree (SnapShotSettings): a component name with a
    /// check box. Checking or unchecking a node does the same to its children.
    /// </summary>
    public class TreeViewModel : INotifyPropertyChanged
    {
        bool? isChecked = true;

        public TreeViewModel(string header)
        {
            Header = header;
            Children = new List<TreeViewModel>();
        }

        public string Header { get; private set; }

        public List<TreeViewModel> Children { get; private set; }

        public bool? IsChecked
        {
            get { return isChecked; }
            set
            {
                isChecked = value;
                if (value.HasValue)
                {
                    foreach (TreeViewModel child in Children)
                        child.IsChecked = value;
                }
                if (PropertyChanged != null)
                    PropertyChanged(this, new PropertyChangedEventArgs("IsChecked"));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
