/*
 * Writes a stale-lists report for the web at options.TargetUrl. StaleBasis picks the scope: 1
 * lists only that web's lists through EnumerateLists, and 2 goes through EnumerateSites, which
 * covers that web and its direct subwebs visible to the current user. Any other value leaves Data
 * holding just Scope and ReportName. Each list gets its URL, title, size in MB, author and last
 * item modification date. Failures are logged and OnCollect still returns true.
 */
using System;
using System.Web;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;

namespace ReportCollectors
{
    internal partial class StaleSitesCollector : BuiltInCollectors.CollectorBase
    {
        internal StaleSitesCollector(yVY51.CollectionOptions scope)
            : base("StaleSites", scope)
        {
            spHelper = new f.SharePointHelper();

            this.options = scope;
        }

        protected override bool OnCollect()
        {
            try
            {
                using (Microsoft.SharePoint.SPSite objSite = new Microsoft.SharePoint.SPSite(this.options.TargetUrl))
                using (SPWeb objWeb = objSite.OpenWeb())
                {
                int staledaysbase = this.options.StaleBasis;
                // The URL is decoded before it is parsed for the web application lookup, while
                // GetUrlZone gets the raw TargetUrl.
                string siteUrl = HttpUtility.UrlDecode(this.options.TargetUrl);

                // If any of these three lookups throws, the catch runs before any Data element is
                // written.
                Microsoft.SharePoint.Administration.SPUrlZone currentLogonZone = spHelper.GetUrlZone(this.options.TargetUrl);
                Microsoft.SharePoint.Administration.SPWebApplication webApp = Microsoft.SharePoint.Administration.SPWebApplication.Lookup(new Uri(siteUrl));
                string strAdminContentDatabaseType = webApp.GetResponseUri(currentLogonZone).OriginalString;

                documentWriter.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "Scope", "Stale Lists");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ReportName", this.options.ReportName);

                    if (staledaysbase == 1)
                    {
                        this.EnumerateLists(objWeb);
                    }
                    else if (staledaysbase == 2)
                    {
                        this.EnumerateSites(objWeb);
                    }
                documentWriter.WriteEndElement();
                }
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("StaleListsDataCollector", "OnCollect", new string[] { exc.Message });
            }
            finally
            {
                documentWriter.Flush();
                documentWriter.Close();

                ActivityBuffer.MessageStream.Position = 0;
            }
            return true;
        }

        /// <summary>
        /// Enumerates the working web lists.
        /// </summary>
        private void EnumerateLists(Microsoft.SharePoint.SPWeb web)
        {
            try
            {
                // One WebInfo element per web, holding a ListInfo for each list.
                documentWriter.WriteStartElement("WebInfo");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebUrl", web.Url);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebTitle", web.Title);

                foreach (SPList list in web.Lists)
                {
                    documentWriter.WriteStartElement("ListInfo");

                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "Url", list.RootFolder.ServerRelativeUrl);
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "Name", list.Title);
                    double dLength = spHelper.GetListStorage(web, list);
                    // Storage is divided by 1,048,576 and rounded to three places, so 3,670,016
                    // gives 3.5; String.Format never uses the "#.000" argument.
                    dLength = double.Parse(String.Format(Math.Round(dLength / 1048576, 3).ToString(), "#.000"));
                    yVY51.XmlHelper.WriteElement<double>(documentWriter, "Size", dLength);
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "CreatedBy", list.Author.Name);
                    yVY51.XmlHelper.WriteElement<DateTime>(documentWriter, "LastModifiedDate", list.LastItemModifiedDate);

                    documentWriter.WriteEndElement();
                }
                documentWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                // A failure ends this web's enumeration: the remaining lists are skipped and the
                // web URL is logged with the message.
                Logging.LogManager.ActiveLogWriter.WriteLine("StaleListsDataCollector", "EnumerateLists", new string[] { web.Url, ex.Message });
            }
        }

        /// <summary>
        /// Enumerate the Child sites
        /// </summary>
        private void EnumerateSites(Microsoft.SharePoint.SPWeb web)
        {

            try
            {
                // The starting web is listed first, then each child.
                this.EnumerateLists(web);
                // GetSubwebsForCurrentUser returns only the direct subwebs the current user can
                // access, so deeper webs are not reached.
                foreach (SPWeb childWeb in web.GetSubwebsForCurrentUser())
                {
                    // The using disposes each child web once its lists are written.
                    using (SPWeb subWeb = childWeb)
                    {
                        this.EnumerateLists(subWeb);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure here stops the remaining subwebs.
                Logging.LogManager.ActiveLogWriter.WriteLine("StaleListsDataCollector", "EnumerateSites", new string[] { web.Url, ex.Message });
            }
        }
    }
}
