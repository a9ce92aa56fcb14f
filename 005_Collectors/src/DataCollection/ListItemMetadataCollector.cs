/*
 * Reads every item of one SharePoint list as the user named by the manager's UserId and sends each
 * item's metadata in pages of up to ten items. OnCollect first resolves the user, then reopens the
 * site with that user's token and pages through the list with an SPQuery. For each page it builds
 * a fresh MemoryStream and XmlWriter and writes one element per item, with an optional MD5
 * checksum and every non-null field value. It then hands the finished page to base.EndCollect.
 * Progress is reported per item through SendProgressStatus, using counters kept on the shared
 * manager.
 */
using System;
using System.IO;
using System.Xml;
using System.Security.Cryptography;
using System.Text;
using System.Collections.Generic;

using Microsoft.SharePoint;

using Reporting;
using BririVan.Models;
using AgentCore;
using Progress;

namespace DataCollection
{
    /// <summary>
    /// This class is internal class which collects the list item metadata from SP database
    /// </summary>
    internal class ListItemMetadataCollector : DataCollectorBase
    {
        internal string listStartTime;
        /// <summary>
        /// The same manager object passed to the base; its CollectedItems and Items counters are
        /// advanced here and read back for progress.
        /// </summary>
        private ReportRequestManager _SPDSCManager;
        private SPSite _Site;
        private SPWeb _Web;
        private SPUser _SPUser;
        private SPList _List;

        /// <summary>
        /// Constructor of the class
        /// </summary>
        /// <param name="manager">Dtata collector maanger object is needed are parameter</param>
        internal ListItemMetadataCollector(ReportRequestManager manager)
            : base("ListItemDataCollector", manager)
        {
            _SPDSCManager = manager;
        }

        /// <summary>
        /// IT will collect list item metadata such as details of list items of the specifed list
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                // This first site is opened without a user token only to look up the user by id;
                // it and its web are disposed before the real work starts.
                using (SPSite site = new SPSite(_SPDSCManager.SiteUrl))
                {
                    _Site = site;
                    using (SPWeb web = site.OpenWeb())
                    {
                        _SPUser = web.AllUsers.GetByID(Convert.ToInt32(_SPDSCManager.UserId));
                    }
                }

                // Reopening with the user's token makes every later read of the web, list and
                // items run with that user's permissions. If GetByID threw, this line is never
                // reached and the outer catch logs the error.
                _Site = new SPSite(_SPDSCManager.SiteUrl, _SPUser.UserToken);
                _Web = _Site.OpenWeb(_SPDSCManager.WebUrl);
                _List = _Web.Lists[_SPDSCManager.ListName];

                SPQuery query = new SPQuery();
                // RecursiveAll returns items inside folders as well as the folders themselves, so
                // folder rows appear in the output too, without a file checksum.
                query.ViewAttributes = "Scope=\"RecursiveAll\"";
                // Page size: a list of 25 items is read in three pages of 10, 10 and 5, and paging
                // ends when SharePoint returns a null position.
                query.RowLimit = 10;

                // An empty list writes no page at all.
                if (_List.Items.Count > 0)
                {
                    do
                    {
                        SPListItemCollection items = null;
                        try
                        {

                            // This is the only path that returns false; the outer finally still
                            // disposes the web and site.
                            if (BririVan.Models.Product.IsEvalPeriodExpired) return false;

                            // Each page replaces the message stream and writer, so every page is a
                            // separate Data document with Scope set to ListItem.
                            Streams.MessageStream = new MemoryStream();
                            XmlWriterSettings settings = new XmlWriterSettings();
                            MessageWriter = XmlWriter.Create(Streams.MessageStream, settings);

                            MessageWriter.WriteStartElement("Data");
                            MessageWriter.WriteElement<string>("Scope", "ListItem");
                            MessageWriter.WriteStartElement("ListItemMetaDatas");

                            items = _List.GetItems(query);

                            foreach (SPListItem item in items)
                            {
                                int openElements = 0;
                                try
                                {
                                    // CollectedItems is a float, so 5 of 20 items gives 25; where no
                                    // count was taken (TotalCount 0) it is infinite or NaN, and nothing throws.
                                    _SPDSCManager.Progress = (_SPDSCManager.CollectedItems / TotalCount) * 100;

                                    using (SiteProgress status = new SiteProgress())
                                    {
                                        status.SiteStatus = "Collecting " + item.Name + " from " + _List.Title+"( "+ _Web.Url +" )";
                                        status.WebsProcessed = _SPDSCManager.ProcessedWebCount;
                                        // Remaining counts are totals minus processed; with 8 webs
                                        // in total and 3 processed, WebsRemaining is 5.
                                        status.WebsRemaining = TotalWebCount - _SPDSCManager.ProcessedWebCount;
                                        status.ListsProcessed = _SPDSCManager.ProcessedListCount;
                                        status.ListsRemaining = TotalListCount - _SPDSCManager.ProcessedListCount;
                                        status.ListItemsProcessed = _SPDSCManager.Items;
                                        status.ListItemsRemaining = TotalListItemsCount - _SPDSCManager.Items;

                                        SendProgressStatus(status);
                                    }


                                    string Checksum = null;

                                    // Only file items get a checksum. Folders and plain list items
                                    // leave Checksum null, and the CheckSum element is then
                                    // omitted.
                                    if (item.FileSystemObjectType == SPFileSystemObjectType.File && item.File != null)
                                    {
                                        using (Stream stream = item.File.OpenBinaryStream())
                                        {
                                            // MD5 digest of the file content: its 16 bytes become
                                            // 32 uppercase hex characters, with a byte of 10
                                            // written as 0A.
                                            byte[] checkSum = MD5.Create().ComputeHash(stream);
                                            StringBuilder sb = new StringBuilder();
                                            for (int i = 0; i < checkSum.Length; i++)
                                            {
                                                sb.Append(checkSum[i].ToString("X2"));
                                            }
                                            Checksum = sb.ToString();
                                        }
                                    }

                                    MessageWriter.WriteStartElement("ListItemMetaData");
                                    openElements = 1;
                                    MessageWriter.WriteElement<string>("jobId", _SPDSCManager.JobId);
                                    MessageWriter.WriteElement<string>("WebUrl", _Web.Url);
                                    MessageWriter.WriteElement<string>("WebTitle", _Web.Title);
                                    MessageWriter.WriteElement<string>("ListUrl", _List.RootFolder.ServerRelativeUrl);
                                    MessageWriter.WriteElement<string>("ListName", _List.Title);
                                    MessageWriter.WriteElement<Guid>("ListId", _List.ID);
                                    MessageWriter.WriteElement<string>("ItemUrl", item.Url);
                                    MessageWriter.WriteElement<string>("ItemName", item.Name);

                                    if (item.ContentType != null)
                                        MessageWriter.WriteElement<string>("ContentType", item.ContentType.Name);

                                    MessageWriter.WriteElement<int>("Id", item.ID);

                                    // Author, editor and both times come from the file, so they
                                    // are written only for items that have one.
                                    if (item.File != null)
                                    {
                                        MessageWriter.WriteElement<SPUser>("ModifiedBy", item.File.ModifiedBy);
                                        MessageWriter.WriteElement<DateTime>("Modified", item.File.TimeLastModified);
                                        MessageWriter.WriteElement<SPUser>("CreatedBy", item.File.Author);
                                        MessageWriter.WriteElement<DateTime>("Created", item.File.TimeCreated);
                                    }

                                    if (Checksum != null)
                                        MessageWriter.WriteElement<string>("CheckSum", Checksum);

                                    MessageWriter.WriteStartElement("MetaDatas");
                                    openElements = 2;
                                    MessageWriter.WriteStartElement("MetaData");
                                    openElements = 3;

                                    // Writes one element per field whose value is not null, named
                                    // by the field's internal name and holding the value's
                                    // ToString text; fields with null values are left out.
                                    foreach (SPField field in item.Fields)
                                    {
                                        if (item[field.InternalName] != null)
                                        {
                                            MessageWriter.WriteElement<string>(field.InternalName.ToString(), item[field.InternalName].ToString());
                                        }
                                    }
                                    MessageWriter.WriteEndElement();
                                    MessageWriter.WriteEndElement();
                                    MessageWriter.WriteEndElement();
                                    openElements = 0;

                                    // The counters move only after all of the item's elements are
                                    // written, so a failed item is not counted.
                                    _SPDSCManager.CollectedItems++;
                                    _SPDSCManager.Items++;
                                }
                                catch (Exception ex)
                                {
                                    ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { ex.Message });
                                    while (openElements-- > 0)
                                        MessageWriter.WriteEndElement();
                                }
                            }

                            // Saves the paging position before the page is closed; a null position
                            // means this was the last page and ends the loop.
                            query.ListItemCollectionPosition = items.ListItemCollectionPosition;

                            // Closes ListItemMetaDatas and then Data.
                            MessageWriter.WriteEndElement();
                            MessageWriter.WriteEndElement();
                            MessageWriter.Flush();
                            MessageWriter.Close();

                            Streams.MessageStream.Position = 0;
                            // Calls the base class's EndCollect directly, bypassing the override
                            // below, so each finished page is handled by the base implementation.
                            base.EndCollect();
                        }
                        catch (Exception ex)
                        {
                            // A failed page is logged and paging continues from the page's next
                            // position, or stops if the page was never fetched.
                            LogStatus(new string[] { "ListItems", ex.Message, ex.StackTrace, Convert.ToString(ex.InnerException) });
                            ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { ex.Message, ex.StackTrace, Convert.ToString(ex.InnerException) });
                            if (items == null) break;
                            query.ListItemCollectionPosition = items.ListItemCollectionPosition;
                        }
                    }
                    while (query.ListItemCollectionPosition != null);
                }

            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.GetInstance().CreateLogFile("ListItemdataCollector", "OnCollect List Items Metadata", new string[] { ex.Message });
            }
            finally
            {
                // Disposes the user-token web and site on every exit, including the early false
                // return, and clears both fields.
                if (_Web != null) _Web.Dispose();
                if (_Site != null) _Site.Dispose();
                _Web = null;
                _Site = null;
            }
            // Exceptions caught by the outer block are only logged, so the result stays true.
            return true;
        }

        /// <summary>
        /// Does nothing; the per-page work goes through base.EndCollect inside OnCollect.
        /// </summary>
        protected override bool EndCollect()
        {
            return true;
        }
    }

}
