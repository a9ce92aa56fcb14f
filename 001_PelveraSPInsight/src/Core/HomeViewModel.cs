using System.Collections.ObjectModel;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// The main window's view model: the provisioned agents that the agent list, the connect
    /// pages and the agent registration share.
    /// </summary>
    public class HomeViewModel : ViewModelBase
    {
        public ObservableCollection<AgentViewModel> AgentCollection { get; set; } = new ObservableCollection<AgentViewModel>();
    }
}
