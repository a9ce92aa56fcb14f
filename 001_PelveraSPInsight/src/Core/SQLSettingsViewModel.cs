/*
 * Holds the bindable SQL Server connection settings (server, database, authentication type and
 * user name) and a progress Visibility. Each setter stores its value and raises OnPropertyChanged
 * with the property's name.
 */
using System.Windows;

namespace Pelvera.SPInsight.Core
{
    public class SQLSettingsViewModel : ViewModelBase
    {    
        #region Properties

        private string serverName = "";
        public string ServerName
        {
            get { return serverName; }
            set
            {
                serverName = value;
                OnPropertyChanged("ServerName");
            }
        }

        private string dataBaseName = "";
        public string DataBaseName
        {
            get { return dataBaseName; }
            set
            {
                dataBaseName = value;
                OnPropertyChanged("DataBaseName");
            }
        }

        /// <summary>
        /// Authentication type is free text; no value is checked against a known set here.
        /// </summary>
        private string authenticationType = "";
        public string AuthenticationType
        {
            get { return authenticationType; }
            set
            {
                authenticationType = value;
                OnPropertyChanged("AuthenticationType");
            }
        }

        private string userName = "";
        public string UserName
        {
            get { return userName; }
            set
            {
                userName = value;
                OnPropertyChanged("UserName");
            }
        }

        /// <summary>
        /// The field has no initialiser, so it starts at the enum default, Visibility.Visible. The
        /// progress indicator therefore shows until code sets Hidden or Collapsed.
        /// </summary>
        private Visibility isProgressNeeded;
        public Visibility IsProgressNeeded
        {
            get { return isProgressNeeded; }
            set
            {
                isProgressNeeded = value;
                OnPropertyChanged("IsProgressNeeded");
            }
        }
        #endregion
    }
}
