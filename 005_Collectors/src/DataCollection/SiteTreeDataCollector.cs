/*
 * Walks every site collection and web in the farm and runs a SiteReportCollector for each one. Web
 * applications from the content service, plus the central administration one, are gathered first.
 * For each site collection, the manager's SiteUrl and WebId are set before the root web is
 * collected, and GetWeb then recurses through all subwebs the same way. Progress on the manager
 * advances as sites are visited, and a Completed Data element is always written at the end.
 */
#region NAMESPACES

using System;
using System.Collections.Generic;
using AgentCore;

#endregion

namespace DataCollection
{
    class SiteTreeDataCollector : DataCollectorBase
    {
        private ReportRequestManager _Manager;
        /// <summary>
        /// Registers under the base name "AllScopeDataCollector" and keeps the manager, whose
        /// SiteUrl, WebId and Progress are changed during the walk.
        /// </summary>
        internal SiteTreeDataCollector(ReportRequestManager Manager) : base("AllScopeDataCollector", Manager)
        {
            _Manager = Manager;


        }
        protected override bool OnCollect()
        {
            bool result = false;
            List<Microsoft.SharePoint.Administration.SPWebApplication> _appCollection = new List<Microsoft.SharePoint.Administration.SPWebApplication>();

            _appCollection.AddRange(Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications);

            _appCollection.Add(Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local);


            try
            {
                // One fifth of the manager's starting Progress is split across the web
                // applications, then across each application's sites. Example: a Progress of 50
                // gives 10; with 2 web applications each gets 5, so one with 4 sites adds 1.25 per
                // site, while one with no sites adds its whole 5 at once.
                float percentForCal = _Manager.Progress / 5;
                float progress_ = 0;

                this.SendProcessStatus("Collecting Web Details...", "0", progress_.ToString(), _Manager.CurrentJobId);

                // progress_ is not changed after this, so the closing status reports this first
                // fifth, not the manager's running Progress.
                progress_ += percentForCal;
                float webIncrValue = 0;

                if (_appCollection.Count > 0)
                {
                    webIncrValue = percentForCal / _appCollection.Count;
                }

                foreach (Microsoft.SharePoint.Administration.SPWebApplication webApplication in _appCollection)
                {
                    float incrvalueofsite = 5f;

                    if (webApplication.Sites.Count > 0)
                    {
                        incrvalueofsite = webIncrValue / webApplication.Sites.Count;
                    }
                    else
                    {
                        _Manager.Progress = _Manager.Progress + webIncrValue;
                    }


                    foreach (Microsoft.SharePoint.SPSite siteCollection in webApplication.Sites)
                    {
                        try
                        {
                            _Manager.SiteUrl = siteCollection.Url;
                            _Manager.Progress = _Manager.Progress + incrvalueofsite;

                            using (Microsoft.SharePoint.SPWeb rootWebSite = siteCollection.OpenWeb())
                            {
                            _Manager.WebId = rootWebSite.ID;
                            SiteReportCollector siteCollFetcher = new SiteReportCollector(_Manager);
                            // result is overwritten by each collector call, so the returned value
                            // reflects only the last site or web processed; GetWeb returns false
                            // for an empty collection.
                            result = siteCollFetcher.CollectData();

                            result = GetWeb(rootWebSite.Webs);
                            }

                            
                        }
                        catch (Exception webEx)
                        {
                            // A failure in one site collection is logged and the walk moves on;
                            // the finally block disposes the site either way.
                            ErrorLogHost.ErrorLogger.GetInstance().Trace("BuiltInSiteColumnDataCollector", "OnCollect", new string[] { webEx.Message });
                        }
                        finally
                        {
                            siteCollection.Dispose();
                        }
                    }
                }

                this.SendProcessStatus("Collecting Web Details Completed...", "0", progress_.ToString(), _Manager.CurrentJobId);
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().Trace("BuiltInSiteColumnDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Written in finally, so the client receives the completion record even after an
                // error.
                this.MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(this.MessageWriter, "Scope", "Completed");
                XmlWriterExtensions.WriteElement(this.MessageWriter, "JobId", _Manager.CurrentJobId);
                this.MessageWriter.WriteEndElement();

                this.MessageWriter.Flush();
                this.MessageWriter.Close();
                this.Streams.MessageStream.Position = 0;
            }
            return result;
        }

        /// <summary>
        /// Depth-first over the given webs: sets WebId, collects the web, recurses into its
        /// subwebs, and disposes each web once its subtree is done. An exception ends the loop over
        /// the remaining siblings at this level and is logged here, so the caller's loop carries
        /// on.
        /// </summary>
        private bool GetWeb(Microsoft.SharePoint.SPWebCollection webs)
        {
            bool result = false;
            try
            {
                foreach (Microsoft.SharePoint.SPWeb subWebSite in webs)
                {
                    try
                    {
                    _Manager.WebId = subWebSite.ID;
                    SiteReportCollector webFetcher = new SiteReportCollector(_Manager);
                    result = webFetcher.CollectData();

                    if (subWebSite.Webs.Count > 0)
                    {
                        result = GetWeb(subWebSite.Webs);
                    }
                    }
                    finally
                    {
                        subWebSite.Dispose();
                    }

                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().Trace("BuiltInSiteColumnDataCollector", "GetWeb", new string[] { ex.Message });
            }
            return result;
        }
    }
}
