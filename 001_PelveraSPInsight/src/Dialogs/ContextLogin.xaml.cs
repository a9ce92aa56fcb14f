/*
 * Shows a login window that hosts a ConnectAgent control, built in Window_Loaded from whichever
 * constructor was used. The site-collection constructor builds the control from the collection's
 * URL and user name and stores it on the site's welcome page. The welcome-page constructor builds
 * it from context info instead. Both paths set the same ParentType value on the control's close
 * button.
 */
namespace Pelvera.SPInsight.Dialogs
{
    using System;
    using System.Windows;
    #region DockitSPMgr Framework
    using Pelvera.Windows.Application.Logging;
    using Pelvera.SPInsight.Core;
    using Pelvera.SPInsight.Pages;
    #endregion

    /// <summary>
    /// Interaction logic for ContextLogin.xaml
    /// </summary>
    public partial class ContextLogin : Window
    {
        private SelectSiteCollection site;
        private SiteCollectionModel siteCollectionModel;
        private WelcomePage welcome;
        internal Core.ContextInfo contextInfo;
        public ContextLogin(SelectSiteCollection site, SiteCollectionModel siteCollectionModel)
        {
            InitializeComponent();
            this.site = site;
            this.siteCollectionModel = siteCollectionModel;
        }
        public ContextLogin(WelcomePage welcome, Core.ContextInfo contextInfo)
        {
            InitializeComponent();
            this.welcome = welcome;
            this.contextInfo = contextInfo;
        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Only the first constructor sets site, so a null site means the window was opened
                // from the welcome page.
                if (this.site != null)
                {
                    this.site.welcomePage.ConnectAgent = new ConnectAgent(this.site, this.siteCollectionModel.URL, siteCollectionModel.UserName);
                    this.LayoutRoot.Children.Add(this.site.welcomePage.ConnectAgent);
                    this.site.welcomePage.ConnectAgent.btnClose.ParentType = 4;
                }
                else
                {
                    this.welcome.ConnectAgent = new ConnectAgent(this.contextInfo, this.welcome);
                    // The password box is cleared and given focus before the control is added, so
                    // the user starts typing into an empty field.
                    this.welcome.ConnectAgent.Password.Password = "";
                    this.welcome.ConnectAgent.Password.Focus();
                    this.LayoutRoot.Children.Add(this.welcome.ConnectAgent);
                    this.welcome.ConnectAgent.btnClose.ParentType = 4;
                }
            }
            catch (Exception error)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContextLogin", "Window_Loaded()", error.Message);
            }
        }
    }
}
