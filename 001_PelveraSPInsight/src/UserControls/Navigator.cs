using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Navigation;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// navigator class to navigate the pages
    /// </summary>
    public sealed class Navigator
    {
        /// <summary>
        /// instance object 
        /// </summary>
        private static readonly Navigator iNav = new Navigator();

        /// <summary>
        /// default constructor
        /// </summary>
        private Navigator() { 
            
        }

        /// <summary>
        /// property to get/set the path of the page being navigated
        /// </summary>
        public static string SourcePath{get;set;}

        /// <summary>
        /// property to get/set the navigation service
        /// </summary>
        public static NavigationService NavigationService { get; set; }


    }
}
