/*
 * Handles the quick-launch flag on saved favourites and the paging and opening of the favourite
 * site collection list on the agent-selection page. The quick-launch toggle reads the clicked
 * row's ContextInfo, opens a SharePointContext from the connection string, and either clears the
 * flag on the first flagged favourite or sets it on the entry matching the row's URL and user
 * while clearing it on all others, then reloads through SiteCollectionLoad. The paging handlers
 * move WebPageIndex, refresh the view of Webappprovider and update the page labels and the
 * previous button. The Enter key and the Proceed button both hand a WebApplicationModel to
 * FavouriteSiteCollection, which navigates the welcome page's frame. Most handlers catch
 * exceptions and only log their message.
 */
using System;
using System.Linq;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Pages;
using System.ServiceModel;
using System.Data.Entity;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Input;


namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SelectAgent.xaml
    /// </summary>
    public partial class SelectAgent : Page, IDisposable
    {
        #region  QuickLaunch
        /// <summary>
        /// to quickload the last open details site collection page while startup
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void loadAsStartUp_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                Button button = sender as Button;

                // The button sits inside a data template, so its TemplatedParent ContentPresenter
                // carries the row's data item; a parent of any other type throws
                // InvalidCastException, which the outer catch logs.
                ContentPresenter visualParent = (ContentPresenter)button.TemplatedParent;
                
                ContextInfo favouritesItem = visualParent.Content as ContextInfo;
                try
                {
                    DBConnectionString connection = new DBConnectionString();
                    string con = connection.GetConnectionString();
                    // Visibility holds the enum name as text, so it is compared with "Visible"; a
                    // visible marker means this row is the current quick launch, and the click
                    // turns the flag off.
                    if (favouritesItem.Visibility == Visibility.Visible.ToString())
                    {
                        using (SharePointContext db = new SharePointContext(con))
                        {
                            // If no favourite has the flag, FirstOrDefault returns null and the
                            // next line throws NullReferenceException; the inner catch logs it and
                            // SiteCollectionLoad is skipped.
                            Favourites visible = db.Favourites.Where(m => m.IsQuickLaunch == true).FirstOrDefault();
                            visible.IsQuickLaunch = false;
                           
                            db.SaveChanges();
                        }
                    }
                    else
                    {
                        using (SharePointContext db = new SharePointContext(con))
                        {
                            // The URL is matched without regard to case by upper-casing both
                            // sides, while userName must match exactly; for example "Site/A" and
                            // "SITE/a" match for the same user.
                            if (db.Favourites.Where(m => m.Url.ToUpper() == favouritesItem.webUrl.ToUpper() && m.userName == favouritesItem.userName).Count() > 0)
                            {
                                Favourites visible = db.Favourites.Where(m => m.Url.ToUpper() == favouritesItem.webUrl.ToUpper() && m.userName == favouritesItem.userName).FirstOrDefault();
                                visible.IsQuickLaunch = true;
                                // Every favourite that differs in URL or in user name is cleared,
                                // so after saving only entries matching this URL and user can keep
                                // the flag.
                                var visible_List = db.Favourites.Where(m => (m.Url.ToUpper() != favouritesItem.webUrl.ToUpper()) || (m.userName != favouritesItem.userName)).ToList();
                                foreach (var i in visible_List)
                                {
                                    i.IsQuickLaunch = false;
                                }
                                // A single SaveChanges commits the set and all the clears
                                // together.
                                db.SaveChanges();
                            }
                        }
                    }
                    // Reloads the list so it shows the new flag state; this runs only when neither
                    // database branch threw.
                    SiteCollectionLoad();
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "loadAsStartUp_Click", ex.Message);
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "loadAsStartUp_Click", ex.Message);
            }
        }
        #endregion
       
        #region Start Up ListBox and favourite Site Collection ListBox...
        /// <summary>
        /// Mouse double click function in quickLaunchlistBox
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void quickLaunchlistBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {

        }


        private void FavoriteSiteCollectionPrevious_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // WebPageIndex is the zero-based page index and lblWebApplicationPageNumber shows it one-based, e.g. index 0 shows
                // page 1 of Webpages.
                if (WebPageIndex > 0)
                {
                    WebPageIndex--;
                    // The view of Webappprovider is rebuilt after the index changes, before the
                    // labels are updated.
                    Webappprovider.View.Refresh();
                    lblWebApplicationPageNumber.Content = WebPageIndex + 1;
                    lblWebApplicationPageCount.Content = Webpages;
                    // Back on the first page there is no earlier page, so the previous button btnPreviousWebApplicationPage
                    // is hidden.
                    if (WebPageIndex < 1)
                    {
                        btnPreviousWebApplicationPage.Visibility = System.Windows.Visibility.Collapsed;
                    }
                   
                }
                else
                {
                    // Already at index 0, the click only hides the button.
                    btnPreviousWebApplicationPage.Visibility = System.Windows.Visibility.Collapsed;
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "FavoriteWebApplicationPrevious_Click", exception.Message);
            }
        }

        /// <summary>
        /// Key Down event for favorite Site Collections
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FavoriteSiteCollectionListBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Key == Key.Return)
                {
                    // Only a selected item of etd that is a WebApplicationModel is opened; any
                    // other item or no selection gives null and Enter does nothing.
                    WebApplicationModel omCustomerLogoInfo = etd.SelectedItem as WebApplicationModel;
                    if (omCustomerLogoInfo != null)
                    {
                        FavouriteSiteCollection(omCustomerLogoInfo);
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "FavoriteWebApplicationListBox_KeyDown", exception.Message);
            }
        }

        private void startUplistBox_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
        }

        private void startUpRemove_Click(object sender, RoutedEventArgs e)
        {
        }
        #endregion

        private void FavoriteSiteCollectionProceed_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Button button = sender as Button;

                ContentPresenter visualParent = (ContentPresenter)button.TemplatedParent;
                // Content that is not a WebApplicationModel becomes null and is still passed on to
                // FavouriteSiteCollection.
                WebApplicationModel omCustomerLogoInfo = visualParent.Content as WebApplicationModel;


                FavouriteSiteCollection(omCustomerLogoInfo);
            }
            catch (Exception exception)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SelectAgent", "FavouriteWebApplicationProceed_Click", exception.Message);
            }
        }



        private void FavouriteSiteCollection(WebApplicationModel webApplication)
        {
            // Without _welcomepage there is no frame to navigate, so the request is quietly dropped.
            if (_welcomepage != null)
            {
                // A new SelectSiteCollection page is built on each call and stored on _welcomepage
                // before the frame navigates to it.
                _welcomepage.SelectSiteCollection = new SelectSiteCollection(_welcomepage, webApplication);
                _welcomepage.ContentFrame.Navigate(_welcomepage.SelectSiteCollection);
            }
        }

        private void FavSiteCollectionNext_Click(object sender, RoutedEventArgs e)
        {
            // Moving forward stops at index Webpages - 1, the last page; with Webpages of 0 or 1 the index
            // never moves.
            if (WebPageIndex < (Webpages - 1))
            {
                WebPageIndex++;
                Webappprovider.View.Refresh();
                lblWebApplicationPageNumber.Content = WebPageIndex + 1;
                lblWebApplicationPageCount.Content = Webpages;

            }
            // The previous button is shown after every Next click, even when the index did not
            // move; for example with Webpages of 1 at index 0 it appears, and a Previous click
            // then only hides it again.
            if (btnPreviousWebApplicationPage.IsVisible == false)
            {
                btnPreviousWebApplicationPage.Visibility = System.Windows.Visibility.Visible;
            }
        }
    }
}
