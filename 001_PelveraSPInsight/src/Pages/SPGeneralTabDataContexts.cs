/*
 * Holds display values for charts and per-user figures: a name with a whole-number size for a
 * column chart entry, and a user's display name, email, login and visit count. Every setter stores
 * the new value before calling the inherited OnPropertyChanged with the property's name, and it
 * does so even when the value is unchanged.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using Pelvera.Windows.Application;

namespace Pelvera.SPInsight.Pages
{
    public class ColumnChartNotification : Notification
    {
        private int _size;
        private string _name="";

        public string Name
        {
            get
            {
                return this._name;
            }
            set
            {
                this._name = value;
                // Keep this string equal to the property name whenever either one is renamed.
                this.OnPropertyChanged("Name");
            }
        }

        public int Size
        {
            get
            {
                return this._size;
            }
            set
            {
                this._size = value;
                this.OnPropertyChanged("Size");
            }
        }
    }


    public class UserContribution : Notification
    {
        // Fields
        private int _topVisits;
        /// <summary>
        /// The string fields start as "", so the getters return "" rather than null until they are
        /// set.
        /// </summary>
        private string _displayName = "";
        private string _email = "";
        private string _loginName = "";

        // Properties
        public string DisplayName
        {
            get
            {
                return this._displayName;
            }
            set
            {
                this._displayName = value;
                this.OnPropertyChanged("DisplayName");
            }
        }

        public string EmailId
        {
            get
            {
                return this._email;
            }

            set
            {
                this._email = value;
                // The name passed here is "EmailId", the property's name, not the name of the
                // _email field.
                this.OnPropertyChanged("EmailId");
            }
        }

        public string LoginName
        {
            get
            {
                return this._loginName;
            }

            set
            {
                this._loginName = value;
                this.OnPropertyChanged("LoginName");
            }
        }

        public int TopVisits
        {
            get
            {
                return this._topVisits;
            }
            set
            {
                this._topVisits = value;
                this.OnPropertyChanged("TopVisits");
            }
        }
    }
}
