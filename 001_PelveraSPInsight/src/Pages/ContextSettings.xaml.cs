/*
 * A page whose list box picks what an inner frame shows, and which keeps the main window's
 * breadcrumb list in step with that frame. Page_Loaded binds the list to a MetroMenu built for
 * "ContextSettings", selects the first entry, captures the main window as Home and subscribes to
 * the frame's Navigated event. Selecting the first entry builds an AuditSettings page for the
 * stored agent and navigates the frame to it. Each arrival at an AuditSettings page removes the
 * other known page crumbs and then adds this page's crumb. Exceptions in the handlers are written
 * to the error log and not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Navigation;
using Pelvera.SPInsight.Core;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for ContextSettings.xaml
    /// </summary>
    public partial class ContextSettings : System.Windows.Controls.Page
    {
        public ContextSettings(ConnectAgent agent)
        {
            InitializeComponent();
            _agent = agent;
        }
        /// <summary>
        /// Replaced by a new instance each time the first list entry is selected, so the frame gets
        /// a fresh page rather than reusing the old one.
        /// </summary>
        internal AuditSettings _auditSettings;
        internal PublishSettings _publishSettings;
        /// <summary>
        /// The main window cast to Home; its breadCrumbList is the collection that AddBreadCrumb
        /// and RemoveBreadCrumb edit.
        /// </summary>
        Home _breadCrumbsInstance;
        public ConnectAgent _agent;

        private void SettingsListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // Only the first entry is handled; selecting any other index leaves the frame
                // unchanged.
                if (SettingsListBox.SelectedIndex == 0)
                {
                    _auditSettings = new AuditSettings(_agent);
                    contextSettingsFrame.Navigate(_auditSettings);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextSettings", "SettingsListBox_SelectionChanged", ex.Message);
            }
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            MetroMenu items = new MetroMenu("ContextSettings");
            SettingsListBox.DataContext = items;            
            // When this changes the selection, SelectionChanged navigates the frame to a new audit
            // settings page.
            SettingsListBox.SelectedIndex =0;
            _breadCrumbsInstance = Application.Current.MainWindow as Home;
            contextSettingsFrame.Navigated += new NavigatedEventHandler(contextSettingsFrame_Navigated);
        }

        void contextSettingsFrame_Navigated(object sender, NavigationEventArgs e)
        {
            try
            {
                if (e.Content is AuditSettings)
                {
                    // Keeps the list on the audit entry whenever the frame lands there; if the
                    // index is already 0 no SelectionChanged is raised, so no further page is
                    // built.
                    SettingsListBox.SelectedIndex = 0;
                    AuditSettings _page = e.Content as AuditSettings;
                    // Removing first and then adding leaves this page's crumb in the list and
                    // drops the crumbs of the other pages listed in RemoveBreadCrumb.
                    RemoveBreadCrumb(_page.Title);
                    AddBreadCrumb(_page.Title);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "contextSettingsFrame_Navigated", ex.Message);
            }
        }

        private void AddBreadCrumb(string a)
        {
            string Title = a;
            BreadcrumbModel nextCrumb = new BreadcrumbModel
            {
                Title = Title,
                Tag = "Collapsed"
            };
            // The crumb is added only when no crumb with the same title exists, so repeated
            // navigations to the same page add no duplicates.
            var item = _breadCrumbsInstance.breadCrumbList.Where(m => m.Title == Title).FirstOrDefault();
            if (item == null)
            {
                _breadCrumbsInstance.breadCrumbList.Add(nextCrumb);
            }
        }

        private void RemoveBreadCrumb(string a)
        {
            try
            {
                BreadcrumbModel itemToRemove;
                // Titles of the pages this frame can show; each one that differs from a is
                // removed. For example, a = "Audit Settings" removes nothing, and any other value
                // removes the "Audit Settings" crumb.
                List<string> pageTitle = new List<string> { "Audit Settings" };
                foreach (var _pageTite in pageTitle)
                {
                    if (_pageTite != a)
                    {
                        itemToRemove = _breadCrumbsInstance.breadCrumbList.Where(m => m.Title == _pageTite).FirstOrDefault();
                        if (itemToRemove != null)
                        {
                            _breadCrumbsInstance.breadCrumbList.Remove(itemToRemove);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("contextPage", "RemoveBreadCrumb", ex.Message);
            }
        }
    }
}
