/*
 * Turns a site page record into a display object with five string properties. An extension method
 * compares two such objects and lists the labels of the properties whose values differ. The
 * constructor logs and swallows any exception, so a null input yields an object whose properties
 * are all null.
 */
using System.ComponentModel;
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SitePagesViewModel
    {
        #region public methods
        public SitePagesViewModel(SitePage sitePage)
        {
            try
            {
                this.SitePageTitle = sitePage.SitePageTitle;
                this.SitePageUrl = sitePage.SitePageUrl;
                this.Author = sitePage.Author;

                this.LastModified = sitePage.LastModified;
                this.Size = sitePage.Size;
            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePageViewModel", "ContentDBViewModel", ex);
            }
        }
        #endregion


        #region properties

        [DisplayName("Site Page Title")]
        public string SitePageTitle { get; set; }

        [DisplayName("Site Page Url")]
        public string SitePageUrl { get; set; }

        [DisplayName("Author")]
        public string Author { get; set; }

        [DisplayName("Last Modified")]
        public string LastModified { get; set; }

        [DisplayName("Size")]
        public string Size { get; set; }


        #endregion
    }

    public static class SitePagesViewModelExtension
    {
        /// <summary>
        /// Callback signature taking one SitePagesViewModel and returning nothing.
        /// </summary>
        public delegate void SitePagesViewModelCallback(SitePagesViewModel SitePageSource);
        /// <summary>
        /// Uses string inequality, which compares by value and case-sensitively, with two nulls
        /// counting as equal. Example: source title "Home" and destination "Home2", all else equal,
        /// gives ["Site Page Title"]; identical objects give an empty list. A null argument throws
        /// NullReferenceException, since nothing here catches it.
        /// </summary>
        public static List<String> GetDifference(this SitePagesViewModel SitepageSource, SitePagesViewModel sitePageDestination)
        {
            List<string> diffrence = new List<string>();
            if (SitepageSource.SitePageTitle != sitePageDestination.SitePageTitle)
                diffrence.Add("Site Page Title");
            if (SitepageSource.SitePageUrl != sitePageDestination.SitePageUrl)
                diffrence.Add("Site Page Url");
            if (SitepageSource.Author != sitePageDestination.Author)
                diffrence.Add("Author");
            if (SitepageSource.LastModified != sitePageDestination.LastModified)
                diffrence.Add("LastModified");
            if (SitepageSource.Size != sitePageDestination.Size)
                diffrence.Add("Size");

            return diffrence;
        }
    }
}
