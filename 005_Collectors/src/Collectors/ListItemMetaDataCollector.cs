/*
 * Collects metadata for every item of one SharePoint list while acting as the requesting user, and
 * streams it to the client in pages of ten items. OnCollect first opens the site under the current
 * identity only to look up the user by ID. It then reopens the site with that user's token and
 * opens the configured web and list. Each page gets its own MemoryStream and XmlWriter2 holding
 * one ListItemMetaData element per item, with its file details, an MD5 checksum for files, and its
 * field values. The page is sent through OnNotificationSend before the query moves on, and
 * per-item progress and counters are kept on the shared manager.
 */
using Microsoft.SharePoint;
using ReportCollection;
using d;
using System;
using System.Text;
using System.Xml;
using System.Security.Cryptography;
using System.IO;
using System.Linq;

namespace Collectors
{
    partial class ListItemMetaDataCollector : CollectorBase
    {
        /// <summary>
        /// spSite and spWeb are opened in OnCollect and disposed in its finally block, so they are
        /// valid only during one OnCollect call.
        /// </summary>
        private SPList List;
        private SPSite spSite;
        private SPWeb spWeb;
        private SPUser spUser;
        private ProgressStatus m_ServiceProcessStatus;
        public string listStartTime = null;
        internal ListItemMetaDataCollector(ReportRequestManager manager)
            : base("ListItemDataCollector", manager)
        {
            this.Manager = manager;
        }

        protected override bool OnCollect()
        {
            try
            {
                // This SPSite runs under the process's own identity and only serves to look up the
                // requesting user; it is disposed before the site is reopened under that user.
                using (SPSite site = new SPSite(this.Manager.spSiteUrl))
                {
                    spSite = site;
                    using (SPWeb web = site.OpenWeb())
                    {
                        // A non-numeric UserId makes Convert.ToInt32 throw, which skips all
                        // collection through the outer catch.
                        spUser = web.AllUsers.GetByID(Convert.ToInt32(this.Manager.UserId));
                    }
                }

                // Opening with spUser.UserToken makes every later SharePoint read run with that
                // user's permissions.
                spSite = new SPSite(this.Manager.spSiteUrl, spUser.UserToken);
                spWeb = spSite.OpenWeb(this.Manager.webUrl);
                List = spWeb.Lists[this.Manager.listId];

                SPQuery query = new SPQuery();
                // RecursiveAll returns items inside folders as well as the folders themselves, so
                // both kinds appear in the output.
                query.ViewAttributes = "Scope=\"RecursiveAll\"";
                // Ten items per page, one message per page: a list of 25 items yields pages of 10,
                // 10 and 5.
                query.RowLimit = 10;
                // An empty list skips the loop, so no message is sent and the method still returns
                // true.
                if (List.Items.Count > 0)
                {
                    // A page that throws is logged in the inner catch, and the do-while condition
                    // is then checked against whatever position was last stored.
                    do
                    {
                        try
                        {
                            // Checked once per page; returning here still runs the finally block
                            // that disposes the web and site.
                            if (BririVan.Models.Product.IsEvalPeriodExpired)
                            {
                                return false;
                            }
                            // Each page starts a new stream and writer, replacing those of the
                            // previous page, which was already closed and sent.
                            MessageLog.MessageStream = new MemoryStream();
                            var settings = new XmlWriterSettings();
                            XmlWriter2 = XmlWriter.Create(MessageLog.MessageStream, settings);
                            XmlWriter2.WriteStartElement("Data");
                            XmlWriterHelper.WriteElement(XmlWriter2, "Scope", "ListItem");
                            XmlWriter2.WriteStartElement("ListItemMetaDatas");
                            // On the first pass ListItemCollectionPosition is null, so GetItems
                            // starts at the first item; later passes continue from the stored
                            // position.
                            SPListItemCollection ListItemCollection = List.GetItems(query);
                            foreach (SPListItem UserEditListItem in ListItemCollection)
                            {
                                // Counts the elements opened for this item, so the catch can close
                                // exactly those and keep the page's XML well formed. If a field
                                // read throws after MetaDatas and MetaData are open, the count is
                                // 3 and three WriteEndElement calls follow.
                                int openElements = 0;
                                try
                                {
                                    // Computed before this item is counted, so the value reflects
                                    // items finished so far.
                                    this.Manager.TaskLength = this.Manager.CompletedTasks / TotalCount * 100.0d;
                                    // A fresh status object is built, sent and disposed for each
                                    // item. Remaining counts are totals minus the manager's
                                    // running counters: TotalListItemsCount 50 with ListItemCount
                                    // 12 reports 38 remaining.
                                    using (ProgressStatus2 serviceProcessStatus = new ProgressStatus2())
                                    {
                                        serviceProcessStatus.SiteStatus = "Collecting " + UserEditListItem.Name + " from " + List.Title + "( " + spWeb.Url + " )";
                                        serviceProcessStatus.WebsProcessed = this.Manager.WebCount;
                                        serviceProcessStatus.WebsRemaining = TotalWebCount - this.Manager.WebCount;
                                        serviceProcessStatus.ListsProcessed = this.Manager.ListCount;
                                        serviceProcessStatus.ListsRemaining = TotalListCount - this.Manager.ListCount;
                                        serviceProcessStatus.ListItemsProcessed = this.Manager.ListItemCount;
                                        serviceProcessStatus.ListItemsRemaining = TotalListItemsCount - this.Manager.ListItemCount;
                                        SendProgressStatus(serviceProcessStatus);
                                    }
                                    string md5 = null;
                                    // Only file items with an attached SPFile get a checksum;
                                    // folders and plain list items leave md5 null, so no CheckSum
                                    // element is written for them.
                                    if (UserEditListItem.FileSystemObjectType == SPFileSystemObjectType.File && UserEditListItem.File != null)
                                    {
                                        SPFile spFile = UserEditListItem.File;
                                        // Reads the file's entire binary content through the hash.
                                        using (Stream fileStrm = spFile.OpenBinaryStream())
                                        {
                                            MD5 md5Check = MD5.Create();
                                            byte[] hash = md5Check.ComputeHash(fileStrm);
                                            StringBuilder sb = new StringBuilder();
                                            // Each byte becomes two uppercase hex digits, so the
                                            // 16-byte MD5 digest yields a 32-character string.
                                            for (int i = 0; i < hash.Length; i++)
                                            {
                                                sb.Append(hash[i].ToString("X2"));
                                            }
                                            md5 = sb.ToString();
                                        }
                                    }
                                    XmlWriter2.WriteStartElement("ListItemMetaData");
                                    openElements++;
                                    XmlWriterHelper.WriteElement(XmlWriter2, "jobId", this.Manager.CurrentJobId);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "WebUrl", spWeb.Url);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "WebTitle", spWeb.Title);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "ListUrl", List.RootFolder.ServerRelativeUrl);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "ListName", List.Title);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "ListId", List.ID);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "ItemUrl", UserEditListItem.Url);
                                    XmlWriterHelper.WriteElement(XmlWriter2, "ItemName", UserEditListItem.Name);
                                    // When the item has no content type, the ContentType element
                                    // is left out rather than written empty.
                                    if (UserEditListItem.ContentType != null)
                                    {
                                        XmlWriterHelper.WriteElement(XmlWriter2, "ContentType", UserEditListItem.ContentType.Name);
                                    }
                                    XmlWriterHelper.WriteElement(XmlWriter2, "Id", UserEditListItem.ID);

                                    // Author and time data come from the file, so items without a
                                    // file get no ModifiedBy, Modified, CreatedBy or Created
                                    // elements.
                                    if (UserEditListItem.File != null)
                                    {
                                        XmlWriterHelper.WriteElement(XmlWriter2, "ModifiedBy", UserEditListItem.File.ModifiedBy);
                                        XmlWriterHelper.WriteElement(XmlWriter2, "Modified", UserEditListItem.File.TimeLastModified);
                                        XmlWriterHelper.WriteElement(XmlWriter2, "CreatedBy", UserEditListItem.File.Author);
                                        XmlWriterHelper.WriteElement(XmlWriter2, "Created", UserEditListItem.File.TimeCreated);
                                    }

                                    if (md5 != null)
                                    {
                                        XmlWriterHelper.WriteElement(XmlWriter2, "CheckSum", md5);
                                    }
                                    XmlWriter2.WriteStartElement("MetaDatas");
                                    openElements++;
                                    XmlWriter2.WriteStartElement("MetaData");
                                    openElements++;

                                    SPFieldCollection FieldCollection = UserEditListItem.Fields;
                                    // Writes one element per field, named by the field's internal
                                    // name and holding its ToString() value; fields whose value is
                                    // null are skipped.
                                    foreach (SPField spField in FieldCollection)
                                    {
                                        object obj = UserEditListItem[spField.InternalName];
                                        if (obj != null)
                                        {
                                            XmlWriterHelper.WriteElement(XmlWriter2, spField.InternalName.ToString(), UserEditListItem[spField.InternalName].ToString());
                                        }
                                    }
                                    // Closes MetaData, MetaDatas and ListItemMetaData in that
                                    // order. Resetting the counter afterwards keeps the catch from
                                    // closing them again if the counter updates below throw.
                                    XmlWriter2.WriteEndElement();
                                    XmlWriter2.WriteEndElement();
                                    XmlWriter2.WriteEndElement();
                                    openElements = 0;

                                    // Counters advance only for items whose XML completed; a
                                    // failed item is logged but not counted.
                                    this.Manager.CompletedTasks = this.Manager.CompletedTasks + 1;
                                    this.Manager.ListItemCount = this.Manager.ListItemCount + 1;
                                }
                                catch (Exception e)
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLog("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { e.Message });
                                    while (openElements-- > 0)
                                    {
                                        XmlWriter2.WriteEndElement();
                                    }
                                }
                            }
                            // Saved before the page is closed and sent; null here means this was
                            // the last page and ends the do-while.
                            query.ListItemCollectionPosition = ListItemCollection.ListItemCollectionPosition;
                            // Closes ListItemMetaDatas and then Data, completing the page document
                            // before it is flushed and rewound.
                            XmlWriter2.WriteEndElement();
                            XmlWriter2.WriteEndElement();
                            XmlWriter2.Flush();
                            XmlWriter2.Close();
                            MessageLog.MessageStream.Position = 0;
                            // The rewound stream goes to the request manager as one message per
                            // page.
                            this.RequestManager.OnNotificationSend(MessageLog.MessageStream);
                        }
                        catch (Exception exx)
                        {
                            // A failed page is written to the collector's own log and to the
                            // shared error log, including stack trace and inner exception.
                            WriteLog(new string[] { "ListItems", exx.Message, exx.StackTrace, Convert.ToString(exx.InnerException) });
                            ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLog("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { exx.Message, exx.StackTrace, Convert.ToString(exx.InnerException) });
                        }
                    } while (query.ListItemCollectionPosition != null);
                }
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().WriteErrorLog("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { ex.Message });
            }
            finally
            {
                // Runs whether collection finished, failed or stopped on the evaluation check.
                if (spWeb != null)
                {
                    spWeb.Dispose();
                }
                if (spSite != null)
                {
                    spSite.Dispose();
                }
            }
            // Reached both after normal completion and after a caught exception, so false comes
            // only from the IsEvalPeriodExpired return.
            return true;
        }
        /// <summary>
        /// Has nothing to finish after collection and reports success.
        /// </summary>
        protected override bool EndCollect()
        {
            return true;
        }

    }
}
