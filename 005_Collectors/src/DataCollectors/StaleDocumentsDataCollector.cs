/*
 * Writes a stale-documents report for one list. OnCollect opens the site and web at the request
 * URL, finds the web's list whose root folder URL equals that URL, and writes a Data element with
 * the web and list details. It then writes one ListItemDetail per item, giving its URL, name,
 * content type, size in megabytes, author, editor and last-modified value. Any failure is logged,
 * and the writer is always flushed, closed and rewound.
 */
using System;
using Microsoft.SharePoint;
using AgentCore;
using DataCollection;

namespace DataCollectors
{
    #region Class definition
    internal class StaleDocumentsDataCollector : DataCollectorBase
    {
        private ReportRequestManager _mgrsettings;

        internal StaleDocumentsDataCollector(ReportRequestManager manager) : base("StaleDocuments", manager)
        {
            _mgrsettings = manager;
        }

        /// <summary>
        /// Returns true whether or not collection succeeded; failures appear only in the error log.
        /// </summary>
        protected override bool OnCollect()
        {
            SPWeb web = null;
            SPSite site = null;
            int scope = 0;
            try
            {
                site = new SPSite(_mgrsettings.ReportUrl);
                web = site.OpenWeb();
                scope = _mgrsettings.ReportScope;
                SPList curList = null;
                foreach (SPList list1 in web.Lists)
                {
                    // Matches the full URL of the list's root folder against
                    // the requested URL with any trailing slash removed; if no list matches,
                    // curList stays null and the exception is only logged.
                    if (string.Equals(_mgrsettings.ReportUrl.TrimEnd('/'), new Uri(web.Url).GetLeftPart(UriPartial.Authority) + list1.RootFolder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase))
                    {
                        string ListTitle = list1.Title;
                        string ListRelativeURL = list1.RootFolder.ServerRelativeUrl;
                        curList = list1;
                        break;
                    }
                }
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement(MessageWriter, "Scope", "Stale Documents");
                XmlWriterExtensions.WriteElement(MessageWriter, "ReportName", _mgrsettings.RequestReportName);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebUrl", web.Url);
                XmlWriterExtensions.WriteElement(MessageWriter, "WebTitle", web.Title);
                XmlWriterExtensions.WriteElement(MessageWriter, "ListUrl", curList.RootFolder.ServerRelativeUrl);
                XmlWriterExtensions.WriteElement(MessageWriter, "ListTitle", curList.Title);
                MessageWriter.WriteStartElement("ListItemDetails");
                // Every item of the list is written, whatever its modification date.
                foreach (SPListItem listItem in curList.Items)
                {
                    MessageWriter.WriteStartElement("ListItemDetail");
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemUrl", listItem.Url);
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemName", listItem.Name);
                    // The name of the content type assigned to the item.
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemContentType", listItem.ContentType.Name);
                    // Converts the size in bytes to megabytes with three decimals; for example,
                    // 1572864 bytes gives 1.5. An item without a file gets an empty size.
                    string sQueryRetlst = listItem.File == null ? string.Empty : string.Concat(double.Parse(string.Format(Math.Round((Double.Parse(Convert.ToString(listItem.File.TotalLength)) / (1024.0 * 1024.0)), 3).ToString(), "#.000")));
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemSize", sQueryRetlst);
                    // Author and Editor are written as the text form of the stored field values.
                    // Modified is passed to WriteElement as the raw field value.
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemAuthor", listItem["Author"].ToString());
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemEditor", listItem["Editor"].ToString());
                    XmlWriterExtensions.WriteElement(MessageWriter, "ListItemLastModified", listItem["Modified"]);
                    MessageWriter.WriteEndElement();
                }
                MessageWriter.WriteEndElement();
                MessageWriter.WriteEndElement();
            }
            catch (Exception ex)
            {
                ErrorLogHost.ErrorLogger.Current().WriteEntry("StaleDocumentsDataCollector", "OnCollect", new string[] { ex.Message });
            }
            finally
            {
                // Runs after success or a logged error: flushes and closes the writer, rewinds the
                // message stream to its start, then disposes the web before its site.
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0;
                if (web != null)
                    web.Dispose();
                if (site != null)
                    site.Dispose();
            }
            return true;
        }
    }
    #endregion
}
