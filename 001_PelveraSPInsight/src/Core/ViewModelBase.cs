/*
 * Raises PropertyChanged for view models; CallerMemberName fills in the caller's name when no name
 * is passed.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Pelvera.SPInsight.Core
{
    public class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The local copy keeps the handler from becoming null between the check and the call.
            PropertyChangedEventHandler propertyChanged = PropertyChanged;
            if (propertyChanged != null)
            {
                propertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
