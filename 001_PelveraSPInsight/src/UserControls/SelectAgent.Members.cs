using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Fields of SelectAgent that its pieces read and write but that no piece declared.
    /// </summary>
    public partial class SelectAgent
    {
        /// <summary>Owner of the dialogs and message boxes this page opens.</summary>
        internal Window ownerWindow;

        private Home home;

        private Home homeWindow;

        /// <summary>The farm popup last opened from a favourite, read by the Escape handler.</summary>
        private Popup esd;

        private bool ers;

        private Window Et3hJZ;

        private bool _loadAgentRefresh;

        private List<ContextInfo> agentList;

        private List<WebApplicationModel> applicationArrayList;

        private ObservableCollection<AgentViewModel> agentViewCollection = new ObservableCollection<AgentViewModel>();

        /// <summary>View over the favourite web applications shown in the grid.</summary>
        internal CollectionView serverConnectionGridView;
    
        /// <summary>
        /// Shows the favourite web applications loaded into applicationArrayList.
        /// </summary>
        private void BindFavoriteWebApplications()
        {
            _webApplicationModel = applicationArrayList;
            ViewFavouriteWebApplications();
        }

        /// <summary>
        /// Shows the favourite site collections loaded into agentList.
        /// </summary>
        private void BindAgents()
        {
            cInfo = agentList;
            ViewFavouriteSites();
        }
    }
}
