/*
 * Holds display models for web applications, site collections and a change-of-site-collection
 * form, plus a plain SiteModel with no notification. The three ViewModelBase types store each
 * notifying value in a backing field and call OnPropertyChanged with the property's name, so WPF
 * bindings refresh after every assignment. WebApplicationModel also carries farm and login details
 * as plain auto properties that raise no notification, so changing them after binding leaves the
 * view stale. Counts, sizes and quotas are kept as strings.
 */
using System;
using System.Windows;
using System.Windows.Controls;


namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Plain auto properties without change notification, so a bound list shows only the values
    /// present at binding time.
    /// </summary>
    public class SiteModel
    {
        public string Image { get; set; }
        public string Title { get; set; }
        public string URL { get; set; }
    }

    /// <summary>
    /// Mixes notifying display properties with non-notifying record fields. Only the first group
    /// updates a bound view when changed.
    /// </summary>
    public class WebApplicationModel : ViewModelBase
    {
        #region Properties

        private string image = "";
        public string Image
        {
            get { return image; }
            set
            {
                image = value;
                OnPropertyChanged("Image");
            }
        }
        private string title = "";
        public string Title
        {
            get { return title; }
            set
            {
                title = value;
                OnPropertyChanged("Title");
            }
        }
        /// <summary>
        /// WebApplicationId is an int starting at 0, while WebApplicationUniqueId below is a Guid.
        /// The two are set separately and never checked against each other.
        /// </summary>
        private int webApplicationId = 0;
        public int WebApplicationId
        {
            get { return webApplicationId; }
            set
            {
                webApplicationId = value;
                OnPropertyChanged("WebApplicationId");
            }
        }
        private Guid webApplicationUniqueId = Guid.Empty;
        public Guid WebApplicationUniqueId
        {
            get { return webApplicationUniqueId; }
            set
            {
                webApplicationUniqueId = value;
                OnPropertyChanged("WebApplicationUniqueId");
            }
        }
        private string url = "";
        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                OnPropertyChanged("URL");
            }
        }
        /// <summary>
        /// Site collection and content database counts are strings, so comparisons on them sort as
        /// text unless parsed: "10" sorts before "9".
        /// </summary>
        private string totalSiteCollectionCount = "";
        public string TotalSiteCollectionCount
        {
            get { return totalSiteCollectionCount; }
            set
            {
                totalSiteCollectionCount = value;
                OnPropertyChanged("TotalSiteCollectionCount");
            }
        }
        private string totalContentDBCount = "";
        public string TotalContentDBCount
        {
            get { return totalContentDBCount; }
            set
            {
                totalContentDBCount = value;
                OnPropertyChanged("TotalContentDBCount");
            }
        }
        /// <summary>
        /// Upload size and quota carry no unit or numeric range here; whatever text is assigned is
        /// shown as is.
        /// </summary>
        private string maximumUploadFileSize = "";
        public string MaximumUploadFileSize
        {
            get { return maximumUploadFileSize; }
            set
            {
                maximumUploadFileSize = value;
                OnPropertyChanged("MaximumUploadFileSize");
            }
        }
        private string quota = "";
        public string Quota
        {
            get { return quota; }
            set
            {
                quota = value;
                OnPropertyChanged("Quota");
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
        /// The farm record a provisioned agent is saved under: its id, farm, server, login and
        /// the window that owns its dialogs.
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Auto properties from here on raise no change notification. Id and FarmId default to 0
        /// and the strings to null, not empty, unlike the notifying fields above.
        /// </summary>
        public int FarmId { get; set; }
        public string FarmName { get; set; }
        public string ApplicationName { get; set; }
        public CommonUtil.ApplicationType ApplicationType { get; set; }
        public string MachineName { get; set; }
        public string LoginUsername { get; set; }
        /// <summary>
        /// SavePassword is a separate flag; LoginPassword keeps its value whatever SavePassword
        /// holds.
        /// </summary>
        public string LoginPassword { get; set; }
        public bool SavePassword { get; set; }
        /// <summary>
        /// Nullable, so null means no owner window has been given, which is distinct from
        /// IntPtr.Zero.
        /// </summary>
        public IntPtr? ParentHandle { get; set; }
        #endregion
    }

    /// <summary>
    /// Bindable site collection row. Every string starts empty, and each setter raises
    /// OnPropertyChanged with the property's own name.
    /// </summary>
    public class SiteCollectionModel : ViewModelBase
    {
        #region Properties

        private string image = "";
        public string Image
        {
            get { return image; }
            set
            {
                image = value;
                OnPropertyChanged("Image");
            }
        }
        private string title = "";
        public string Title
        {
            get { return title; }
            set
            {
                title = value;
                OnPropertyChanged("Title");
            }
        }
        private string url = "";
        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                OnPropertyChanged("URL");
            }
        }
        private string siteCollectionContentDB = "";
        public string SiteCollectionContentDB
        {
            get { return siteCollectionContentDB; }
            set
            {
                siteCollectionContentDB = value;
                OnPropertyChanged("SiteCollectionContentDB");
            }
        }
        private string siteCollectionQuota = "";
        public string SiteCollectionQuota
        {
            get { return siteCollectionQuota; }
            set
            {
                siteCollectionQuota = value;
                OnPropertyChanged("SiteCollectionQuota");
            }
        }

        private string siteCollectionPrimaryAdmin = "";
        public string SiteCollectionPrimaryAdmin
        {
            get { return siteCollectionPrimaryAdmin; }
            set
            {
                siteCollectionPrimaryAdmin = value;
                OnPropertyChanged("SiteCollectionPrimaryAdmin");
            }
        }
        private string siteCollectionEmail = "";
        public string SiteCollectionEmail
        {
            get { return siteCollectionEmail; }
            set
            {
                siteCollectionEmail = value;
                OnPropertyChanged("SiteCollectionEmail");
            }
        }
        /// <summary>
        /// Used quota and quota are separate strings. Nothing computes one from the other or checks
        /// that the used value stays below the limit.
        /// </summary>
        private string siteCollectionUsedQuota = "";
        public string SiteCollectionUsedQuota
        {
            get { return siteCollectionUsedQuota; }
            set
            {
                siteCollectionUsedQuota = value;
                OnPropertyChanged("SiteCollectionUsedQuota");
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
        /// The field has no initialiser, so it starts at Visibility.Visible and the user name shows
        /// until code hides it.
        /// </summary>
        private Visibility userNameVisible;
        public Visibility UserNameVisible
        {
            get { return userNameVisible; }
            set
            {
                userNameVisible = value;
                OnPropertyChanged("UserNameVisible");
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
        /// <summary>The web application the site collection belongs to (ConnectAgent reads it).</summary>
        private Guid webApplicationUniqueId = Guid.Empty;
        public Guid WebApplicationUniqueId
        {
            get { return webApplicationUniqueId; }
            set
            {
                webApplicationUniqueId = value;
                OnPropertyChanged("WebApplicationUniqueId");
            }
        }
        #endregion
    }

    /// <summary>
    /// A narrow model with only title, URL and primary admin, each notifying on set. It carries no
    /// image, quota or web application id.
    /// </summary>
    public class ChangeSiteCollectionModel : ViewModelBase
    {
        #region Properties

        private string title = "";
        public string Title
        {
            get { return title; }
            set
            {
                title = value;
                OnPropertyChanged("Title");
            }
        }
        /// <summary>
        /// URL is spelt in capitals, matching the other models here, so a shared binding path works
        /// across them.
        /// </summary>
        private string url = "";
        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                OnPropertyChanged("URL");
            }
        }

        private string siteCollectionPrimaryAdmin = "";
        public string SiteCollectionPrimaryAdmin
        {
            get { return siteCollectionPrimaryAdmin; }
            set
            {
                siteCollectionPrimaryAdmin = value;
                OnPropertyChanged("SiteCollectionPrimaryAdmin");
            }
        }
        #endregion
    }
}
