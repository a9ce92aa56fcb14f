/*
 * The Connect page runs a four-step menu (agent, web application, site, connect) that puts a new
 * panel into a frame for each step and keeps the main window's breadcrumb list in step with the
 * frame. A menu selection builds the panel and navigates. The frame's Navigated handler then sets
 * the menu index to match the content type and updates the breadcrumbs. The Navigated handler is
 * attached, and the Home window fetched, only once the page has loaded. Exceptions in each handler
 * are written to the error log instead of propagating.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.UserControls;
using Pelvera.Windows.Application.Logging;
namespace Pelvera.SPInsight.Pages
{
	public partial class Connect : System.Windows.Controls.Page
	{
		internal SelectAgent ucSelectAgent;
		internal SelectSiteCollection SiteCollectionInfo;
		internal SelectWebApplication ucSelectWebApplication;
		public Home _home;
		internal ConnectAgent ucConnectAgent;
		internal SelectSite ucSelectSite;

		public Connect()
		{
			InitializeComponent();
			// Page_Loaded detaches itself after its first run, so its setup happens once even if
			// the page is loaded again.
			Page.Loaded += new RoutedEventHandler(Page_Loaded);
		}

		void Page_Loaded(object sender, RoutedEventArgs e)
		{
            MetroMenu Menu = new MetroMenu("Connect");
            ConnectList.DataContext = Menu;
            // The Navigated handler is attached only after this index is set.
            ConnectList.SelectedIndex = 0;


            ConnectFrame.Navigated += new NavigatedEventHandler(ConnectFrame_Navigated);
            // If the main window is not a Home, _home stays null, and every breadcrumb update
            // throws inside its try block and is only logged.
            _home = System.Windows.Application.Current.MainWindow as Home;
            // Removal with a new delegate instance still works, because delegates with the same
            // target and method compare equal.
            Page.Loaded -= new RoutedEventHandler(Page_Loaded);
		}

		private void ConnectList_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
            try
            {
                // Each selection builds a new panel, so whatever was entered on an earlier panel
                // for that step is not reused.
                if (ConnectList.SelectedIndex == 0)
                {
                    ucSelectAgent = new SelectAgent(this);
                    ConnectFrame.Navigate(ucSelectAgent);
                }
                else if (ConnectList.SelectedIndex == 1)
                {
                    ucSelectWebApplication = new SelectWebApplication(this);
                    ConnectFrame.Navigate(ucSelectWebApplication);
                }
                else if (ConnectList.SelectedIndex == 2)
                {
                    // SelectSite is given the agent panel most recently built for index 0, which
                    // is null if index 0 has not been chosen yet.
                    ucSelectSite = new SelectSite(ucSelectAgent);
                    ConnectFrame.Navigate(ucSelectSite);
                }
                else if (ConnectList.SelectedIndex == 3)
                {
                    // ConnectAgent receives whatever SiteCollectionInfo holds at this moment, and
                    // the site chosen on Select Site.
                    ucConnectAgent = new ConnectAgent(SiteCollectionInfo, ucSelectSite != null && ucSelectSite.lstSites.SelectedItem is SiteModel ? ((SiteModel)ucSelectSite.lstSites.SelectedItem).URL : null, "");
                    ConnectFrame.Navigate(ucConnectAgent);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Connect", "ConnectList_SelectionChanged", ex.Message);
            }
		}

		private void ucTreeView_Loaded(object sender, RoutedEventArgs e)
		{
		}

        private void AddBreadcumb(string title)
        {
            try
            {
                BreadcrumbModel breadcrumb = new BreadcrumbModel() { Title = title, Tag = "Collapsed" };
                // Titles act as keys, so navigating back to a page with a title already in the
                // list adds no second entry.
                if (_home.breadCrumbList.Where(m => m.Title == title).FirstOrDefault() == null)
                {
                    _home.breadCrumbList.Add(breadcrumb);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Connect", "AddBreadcumb", ex.Message);
            }
        }

        private void RemovePrevBreadcrumb(string currentPageTitle)
        {
            try
            {
                // Every listed title except the current one is removed. For example, if the
                // current title is "Select Site", the other three entries go and "Select Site"
                // stays. Titles not in this list are never touched.
                List<string> prevPageTitle = new List<string>() { "SharePoint Farms", "Select Web Application", "Select Site", "Context" };
                foreach (string PageTitle in prevPageTitle)
                {
                    if (PageTitle != currentPageTitle)
                    {
                        BreadcrumbModel breadcrumb = _home.breadCrumbList.Where(m => m.Title == PageTitle).FirstOrDefault();
                        if (breadcrumb != null)
                            _home.breadCrumbList.Remove(breadcrumb);
                    }
                }
            }
            catch(Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Connect", "ConnectFrame_Navigated", ex.Message);
            }
            return;
        }

        private void ConnectFrame_Navigated(object sender, NavigationEventArgs e)
        {
            // The menu index is only brought in step with the frame here, so its handler, which
            // opens a fresh panel and navigates again, is detached meanwhile.
            ConnectList.SelectionChanged -= ConnectList_SelectionChanged;
            // Each branch returns early, and the finally block still runs to re-attach the
            // handler.
            try
            {
                // Connect drill down
                if (e.Content is SelectAgent)
                {
                    ConnectList.SelectedIndex = 0;
                    SelectAgent suc = (e.Content as SelectAgent);
                    // The current title is added first and the others removed after, so the list
                    // ends holding just this step out of the listed four.
                    AddBreadcumb(suc.Title);
                    RemovePrevBreadcrumb(suc.Title);
                    return;
                }
                else if (e.Content is SelectWebApplication)
                {
                    ConnectList.SelectedIndex = 1;
                    SelectWebApplication suc = (e.Content as SelectWebApplication);
                    AddBreadcumb(suc.Title);
                    RemovePrevBreadcrumb(suc.Title);
                    return;
                }
                else if (e.Content is SelectSite)
                {
                    // Select Site is opened by the menu handler (index 2) and matched here by
                    // content type.
                    ConnectList.SelectedIndex = 2;
                    SelectSite suc = (e.Content as SelectSite);
                    AddBreadcumb(suc.Title);
                    RemovePrevBreadcrumb(suc.Title);
                    return;
                }
                else if (e.Content is ConnectAgent)
                {
                    // Reaching ConnectAgent changes only the menu index; the breadcrumbs are left
                    // as the previous step set them.
                    ConnectList.SelectedIndex = 3;
                    ConnectAgent suc = (e.Content as ConnectAgent);
                    return;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Connect", "ConnectFrame_Navigated", ex.Message);
            }
            finally
            {
                // Running in finally re-attaches the selection handler even after an exception or
                // an early return, so the menu keeps working.
                ConnectList.SelectionChanged += ConnectList_SelectionChanged;
            }
        }
	}
}
