/*
 * Holds a name and a size for one pie chart entry. Each setter stores the new value and then calls
 * the inherited OnPropertyChanged with that property's own name.
 */
using Microsoft.SharePoint.Client;
using System.Runtime.CompilerServices;
using Pelvera.DockitSPMgr;
using Pelvera.Windows.Application;

namespace Pelvera.SPInsight.Pages
{
    public class PieChartNotification : Notification
    {
        private double _size;
        /// <summary>
        /// Starts empty rather than null, so Name returns "" until it is assigned.
        /// </summary>
        private string _Name = "";

        public string Name
        {
            get
            {
                return this._Name;
            }
            set
            {
                this._Name = value;
                this.OnPropertyChanged("Name");
            }
        }

        public double Size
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
}
