/*
 * Collects list data for every list in a site collection's root web and in all webs beneath it,
 * running as the user named by options.UserId. OnCollect opens the site with the process identity
 * only to resolve that user, then reopens it with the user's token. It collects the root web's
 * lists itself, then lets GetLists recurse depth-first through the subwebs. For each list it
 * writes WebId and ListId into the one shared options object and hands that object to a new
 * ListDataCollector. Whatever happens, the finally block appends a Data element marking the job
 * Completed, closes the document writer and rewinds the activity stream.
 */
using System;
using System.Collections.Generic;

namespace BuiltInCollectors
{
    internal partial class BuiltInListCollector : CollectorBase
    {
        /// <summary>
        /// Site Overview declaration
        /// </summary>
        private Microsoft.SharePoint.SPSite _spSite = null;
        /// <summary>
        /// Resolved in the first pass of OnCollect; its UserToken opens the site that all later
        /// reads go through.
        /// </summary>
        private Microsoft.SharePoint.SPUser _spUser = null;

        internal BuiltInListCollector(yVY51.CollectionOptions scope)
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
                // Weightage is split into thirds but only one third is ever added: with Weightage
                // 30 the first status reports 0 and the final one reports 10.
                float perWebContribution = options.Weightage / 3f;
                float contributedWeightage = 0;
                using (Microsoft.SharePoint.SPSite objSite1 = new Microsoft.SharePoint.SPSite(options.SiteUrl))
                {
                    _spSite = objSite1;
                    using (Microsoft.SharePoint.SPWeb objWeb1 = objSite1.OpenWeb())
                    {
                        // A non-numeric UserId or an unknown ID throws here; the catch logs it and
                        // the finally still writes the Completed element.
                        _spUser = objWeb1.AllUsers.GetByID(System.Convert.ToInt32(options.UserId));
                    }
                }

                _spSite = new Microsoft.SharePoint.SPSite(options.SiteUrl, _spUser.UserToken);
                web = _spSite.OpenWeb();

                options.WebId = web.ID;
                SendProcessStatus("Collecting List Details...", "0", contributedWeightage.ToString(), options.JobId); contributedWeightage = contributedWeightage + perWebContribution;

                options.WebId = web.ID;
                // The root web's own lists are handled here because GetLists only visits the webs
                // in the collection it is given.
                foreach (Microsoft.SharePoint.SPList list in web.Lists)
                {
                    options.ListId = list.ID;
                    ListDataCollector listCollector = new ListDataCollector(options);
                    collectedInfo = listCollector.CollectData();
                }

                // This overwrites the root lists' result, so OnCollect returns the last result
                // from the subweb walk, or false when the root has no subwebs.
                collectedInfo = GetLists(web.Webs);

                SendProcessStatus("Collecting List Completed...", "0", contributedWeightage.ToString(), options.JobId);
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("BuiltInListReport", "OnCollect", new string[] { exc.Message });
            }
            finally
            {
                if (web != null) web.Dispose();
                if (_spSite != null) _spSite.Dispose();
                //Note: Close the documentWriter to make sure partial data are not written onto the file
                documentWriter.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "Scope", "Completed");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "JobId", options.JobId);
                documentWriter.WriteEndElement();
                documentWriter.Flush();
                documentWriter.Close();

                ActivityBuffer.MessageStream.Position = 0;
            }
            return collectedInfo;
        }


        /// <summary>
        /// Get Child Webs
        /// </summary>
        /// <param name="spWebCollection"></param>
        /// <returns></returns>
        private bool GetLists(Microsoft.SharePoint.SPWebCollection spWebCollection)
        {
            // Walks depth-first: each web's lists are collected before its subwebs, and each web
            // is disposed after its subtree. A failure inside a recursive call is caught at that
            // level, so the caller carries on with its next sibling web.
            bool collectedInfo = false;
            try
            {
                foreach (Microsoft.SharePoint.SPWeb spWeb in spWebCollection)
                {
                    options.WebId = spWeb.ID;
                    foreach (Microsoft.SharePoint.SPList list in spWeb.Lists)
                    {
                        options.ListId = list.ID;
                        ListDataCollector listCollector = new ListDataCollector(options);
                        collectedInfo = listCollector.CollectData();
                    }

                    if (spWeb.Webs.Count > 0)
                    {
                        collectedInfo = GetLists(spWeb.Webs);
                    }
                    spWeb.Dispose();
                }
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("BuiltInListReport", "GetLists", new string[] { exc.Message });
            }
            return collectedInfo;
        }


    }
} // end of Namespace
