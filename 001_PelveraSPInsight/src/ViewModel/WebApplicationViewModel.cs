using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.ViewModel
{
    /// <summary>
    /// DataContext of SelectWebApplication: the web applications of the chosen farm. The list is
    /// filled from a worker thread, so changes to it are made under fid, which the binding
    /// engine also takes.
    /// </summary>
    public class WebApplicationViewModel : ViewModelBase
    {
        public readonly object fid = new object();

        public WebApplicationViewModel()
        {
            WebApplicationModel = new ObservableCollection<WebApplicationModel>();
            BindingOperations.EnableCollectionSynchronization(WebApplicationModel, fid);
        }

        public ObservableCollection<WebApplicationModel> WebApplicationModel { get; private set; }
    }
}
