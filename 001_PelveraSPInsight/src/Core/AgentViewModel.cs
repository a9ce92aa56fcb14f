/*
 * Holds the bindable state of one agent row: identity, farm, version, licence and connection
 * details as strings or ints, plus Visibility flags and a brush that switch parts of the row on
 * and off. Each property setter stores the value in its backing field and then calls
 * OnPropertyChanged with the property's own name, so a WPF binding refreshes after every
 * assignment. String fields start empty, numbers at 0 and Visibility flags at Collapsed or Hidden,
 * so a fresh row shows no buttons or status marks until code sets them. ID and ExtendedProperties
 * are plain auto properties and raise no notification.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Derives from ViewModelBase for OnPropertyChanged. Every notifying property in this class
    /// uses the same store-then-notify setter with no equality check, so assigning the same value
    /// again still raises the event.
    /// </summary>
    public class AgentViewModel : ViewModelBase
    {
        #region Properties

        private string image = "";
        public string Image
        {
            get { return image; }
            set
            {
                image = value;
                // The literal must match the property name exactly. A misspelt name raises the
                // event for a name no binding listens to, and the view keeps showing the old value
                // without any error.
                OnPropertyChanged("Image");
            }
        }
        private string agentName = "";
        public string AgentName
        {
            get { return agentName; }
            set
            {
                agentName = value;
                OnPropertyChanged("AgentName");
            }
        }

        private string agentUserName = "";
        public string AgentUserName
        {
            get { return agentUserName; }
            set
            {
                agentUserName = value;
                OnPropertyChanged("AgentUserName");
            }
        }

        /// <summary>
        /// Collapsed takes no layout space, so the brackets around the SharePoint version leave no
        /// gap while they are not shown.
        /// </summary>
        private Visibility sPVersionBracketsVisibility = Visibility.Collapsed;
        public Visibility SPVersionBracketsVisibility
        {
            get { return sPVersionBracketsVisibility; }
            set
            {
                sPVersionBracketsVisibility = value;
                OnPropertyChanged("SPVersionBracketsVisibility");
            }
        }

        /// <summary>
        /// Hidden, unlike Collapsed, keeps the button's layout space, so the row does not shift
        /// when the Proceed button is shown later.
        /// </summary>
        private Visibility proceedButtonVisibility = Visibility.Hidden;
        public Visibility ProceedButtonVisibility
        {
            get { return proceedButtonVisibility; }
            set
            {
                proceedButtonVisibility = value;
                OnPropertyChanged("ProceedButtonVisibility");
            }
        }

        /// <summary>
        /// Also starts Hidden, so showing the Delete button later does not move neighbouring
        /// columns.
        /// </summary>
        private Visibility deleteButtonVisibility = Visibility.Hidden;
        public Visibility DeleteButtonVisibility
        {
            get { return deleteButtonVisibility; }
            set
            {
                deleteButtonVisibility = value;
                OnPropertyChanged("DeleteButtonVisibility");
            }
        }

        private string agentId = "";
        public string AgentId
        {
            get { return agentId; }
            set
            {
                agentId = value;
                OnPropertyChanged("AgentId");
            }
        }

        private string farmId = "";
        public string FarmId
        {
            get { return farmId; }
            set
            {
                farmId = value;
                OnPropertyChanged("FarmId");
            }
        }

        private string sharePointVersion = "";
        public string SharePointVersion
        {
            get { return sharePointVersion; }
            set
            {
                sharePointVersion = value;
                OnPropertyChanged("SharePointVersion");
            }
        }

        private string licenseType = "";
        public string LicenseType
        {
            get { return licenseType; }
            set
            {
                licenseType = value;
                OnPropertyChanged("LicenseType");
            }
        }

        private string agentStatus = "";
        public string AgentStatus
        {
            get { return agentStatus; }
            set
            {
                agentStatus = value;
                OnPropertyChanged("AgentStatus");
            }
        }

        private string type = "";
        public string Type
        {
            get { return type; }
            set
            {
                type = value;
                OnPropertyChanged("Type");
            }
        }
        private string port = "";
        public string Port
        {
            get { return port; }
            set
            {
                port = value;
                OnPropertyChanged("Port");
            }
        }

        private string centralAdminUrl = "";
        public string CentralAdminUrl
        {
            get { return centralAdminUrl; }
            set
            {
                centralAdminUrl = value;
                OnPropertyChanged("CentralAdminUrl");
            }
        }

        /// <summary>
        /// Integer tag with a default of 0. CompareHistoryCollectionModel and
        /// HistoryCollectionModel use a string Tag instead, so values are not interchangeable
        /// between them.
        /// </summary>
        private int tag = 0;
        public int Tag
        {
            get { return tag; }
            set
            {
                tag = value;
                OnPropertyChanged("Tag");
            }
        }


        /// <summary>
        /// A numeric licence value kept apart from the LicenseType string; setting one does not
        /// update the other.
        /// </summary>
        private int agentLicenseType = 0;
        public int AgentLicenseType
        {
            get { return agentLicenseType; }
            set
            {
                agentLicenseType = value;
                OnPropertyChanged("AgentLicenseType");
            }
        }
        private string farmType = "";
        public string FarmType
        {
            get { return farmType; }
            set
            {
                farmType = value;
                OnPropertyChanged("FarmType");
            }
        }
        private string color = "";
        public string Color
        {
            get { return color; }
            set
            {
                color = value;
                OnPropertyChanged("Color");
            }
        }


        /// <summary>
        /// Integer progress value starting at 0. The setter stores any int without clamping it to a
        /// range.
        /// </summary>
        private int settingsProgress = 0;
        public int SettingsProgress
        {
            get { return settingsProgress; }
            set
            {
                settingsProgress = value;
                OnPropertyChanged("SettingsProgress");
            }
        }
        /// <summary>
        /// The loading, connected and disconnected marks all start Collapsed. Nothing here keeps
        /// them exclusive, so code that shows one must collapse the others itself.
        /// </summary>
        private Visibility loadingVisibility = Visibility.Collapsed;
        public Visibility LoadingVisibility
        {
            get { return loadingVisibility; }
            set
            {
                loadingVisibility = value;
                OnPropertyChanged("LoadingVisibility");
            }
        }
        private Visibility connectedVisibility = Visibility.Collapsed;
        public Visibility ConnectedVisibility
        {
            get { return connectedVisibility; }
            set
            {
                connectedVisibility = value;
                OnPropertyChanged("ConnectedVisibility");
            }
        }

        private Visibility disconnectedVisibility = Visibility.Collapsed;
        public Visibility DisconnectedVisibility
        {
            get { return disconnectedVisibility; }
            set
            {
                disconnectedVisibility = value;
                OnPropertyChanged("DisconnectedVisibility");
            }
        }

        /// <summary>
        /// The SQL Server instance the agent reported.
        /// </summary>
        private string sqlServerInstance = "";
        public string SQLServerInstance
        {
            get { return sqlServerInstance; }
            set
            {
                sqlServerInstance = value;
                OnPropertyChanged("SQLServerInstance");
            }
        }

        /// <summary>
        /// Further values the agent reported, by name.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, object> ExtendedProperties { get; set; }

        /// <summary>The agent's row Id in the ProvisionAgents table.</summary>
        public int ID { get; set; }

        /// <summary>
        /// The agent this row stands for (the row itself), as the agent manager names it.
        /// </summary>
        public AgentViewModel CurrentAgent
        {
            // Returns the same instance rather than a copy. As a get-only property it never raises
            // a change notification.
            get { return this; }
        }

        /// <summary>
        /// Pack URI of the icon shown beside the agent's status.
        /// </summary>
        private string agentIconSource = "";
        public string AgentIconSource
        {
            get { return agentIconSource; }
            set
            {
                agentIconSource = value;
                OnPropertyChanged("AgentIconSource");
            }
        }

        /// <summary>
        /// Brush of the status mark: the ConnectedBrush or ErrorBrush resource after a ping.
        /// </summary>
        private System.Windows.Media.Brush statusBrush;
        /// <summary>
        /// The backing field starts null, so no status brush exists until one is assigned.
        /// </summary>
        public System.Windows.Media.Brush StatusBrush
        {
            get { return statusBrush; }
            set
            {
                statusBrush = value;
                OnPropertyChanged("StatusBrush");
            }
        }
        #endregion

    }
}
