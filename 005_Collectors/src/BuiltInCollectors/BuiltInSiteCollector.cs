/*
 * Collects web data for a site collection's root web and every web beneath it, as the user whose
 * ID is options.UserId. OnCollect resolves that user through a site opened with the process
 * identity and then reopens the site with the user's token. It runs a WebDataCollector for the
 * root web unless CollectionScope is "Webs", and lets GetWeb recurse through all subwebs. Each
 * web's ID goes into the shared options object just before its collector is created. The finally
 * block always writes a Data element with Scope Completed and the job ID before disposing the web
 * and site.
 */
using System;

namespace BuiltInCollectors
{
    internal partial class BuiltInSiteCollector : CollectorBase
    {
        /// <summary>
        /// Site Overview declaration
        /// </summary>
        private Microsoft.SharePoint.SPSite _spSite = null;
        private Microsoft.SharePoint.SPUser _spUser = null;

        internal BuiltInSiteCollector(yVY51.CollectionOptions scope)
            : base("SiteCollectionBaseDataCollector", scope)
        {
            options = scope;
        }

        /// <summary>
        /// OnCollect Method
        /// </summary>
        protected override bool OnCollect()
        {
            bool collectedInfo = false;
            Microsoft.SharePoint.SPWeb web = null;
            try
            {
                // Only one third of Weightage is ever added: with Weightage 9 the first status
                // reports 0 and the completion status reports 3.
                float perWebContribution = options.Weightage / 3f;
                float contributedWeightage = 0;

                using (Microsoft.SharePoint.SPSite objSite1 = new Microsoft.SharePoint.SPSite(options.SiteUrl))
                {
                    _spSite = objSite1;
                    using (Microsoft.SharePoint.SPWeb objWeb1 = objSite1.OpenWeb())
                    {
                        _spUser = objWeb1.AllUsers.GetByID(System.Convert.ToInt32(options.UserId));
                    }
                }

                // From here on every read runs with the permissions of the user resolved above.
                _spSite = new Microsoft.SharePoint.SPSite(options.SiteUrl, _spUser.UserToken);

                SendProcessStatus("Collecting Web Details...", "0", contributedWeightage.ToString(), options.JobId); contributedWeightage = contributedWeightage + perWebContribution;

                web = _spSite.OpenWeb();
                options.WebId = web.ID;
                // With scope "Webs" the root web is skipped and only its subwebs are collected.
                if (options.CollectionScope != "Webs")
                {
                    WebDataCollector webCollector = new WebDataCollector(options);
                    collectedInfo = webCollector.CollectData();
                }
                // The root web's result is overwritten, so the return value is the last one from
                // the subweb walk, or false when the root has no subwebs.
                collectedInfo = GetWeb(web.Webs);

                SendProcessStatus("Collecting Web Details Completed...", "0", contributedWeightage.ToString(), options.JobId);
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("BuiltInSiteReport", "OnCollect", new string[] { exc.Message });
            }
            finally
            {
                //Note: Close the documentWriter to make sure partial data are not written onto the file
                documentWriter.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "Scope", "Completed");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "JobId", options.JobId);
                documentWriter.WriteEndElement();
                documentWriter.Flush();
                documentWriter.Close();

                ActivityBuffer.MessageStream.Position = 0;

                if (web != null)
                {
                    web.Dispose();
                }
                if (_spSite != null)
                {
                    _spSite.Dispose();
                }
            }

            return collectedInfo;
        }

        private bool GetWeb(Microsoft.SharePoint.SPWebCollection spWebCollection)
        {
            // Visits each web in the collection, collecting its data and then recursing into its
            // subwebs. The inner finally disposes each web even when its collection or recursion
            // throws, and the outer catch then logs the error and ends this level's loop.
            bool collectedInfo = false;
            try
            {
                WebDataCollector webCollector;
                foreach (Microsoft.SharePoint.SPWeb spWeb in spWebCollection)
                {
                    try
                    {
                        options.WebId = spWeb.ID;
                        webCollector = new WebDataCollector(options);
                        collectedInfo = webCollector.CollectData();

                        if (spWeb.Webs.Count > 0)
                        {
                            collectedInfo = GetWeb(spWeb.Webs);
                        }
                    }
                    finally
                    {
                        spWeb.Dispose();
                    }
                }
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("BuiltInSiteReport", "GetWeb", new string[] { exc.Message });
            }
            return collectedInfo;
        }
    }
} // end of Namespace
