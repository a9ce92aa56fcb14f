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

        /// <summary>The agent connected now; the agent list copies each reported agent's details into it.</summary>
        public AgentViewModel agent { get; set; } = new AgentViewModel();
    }
}
