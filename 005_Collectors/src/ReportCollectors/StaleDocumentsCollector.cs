/*
 * Writes a stale-documents report listing every item of the list at options.TargetUrl with its
 * content type, size, author, editor and last-modified value. The site and web are held in locals
 * so the finally block can dispose them after the writer is flushed and closed. Failures are only
 * logged, and true is returned in every case.
 */
using System;
using System.IO;
using Microsoft.SharePoint;

namespace ReportCollectors
{
    internal partial class StaleDocumentsCollector : BuiltInCollectors.CollectorBase
    {
        internal StaleDocumentsCollector(yVY51.CollectionOptions scope)
            : base("StaleDocuments", scope)
        {
            this.options = scope;
        }

        /// <summary>
        /// OnCollect data collection
        /// </summary>
        protected override bool OnCollect()
        {
            SPSite objSite = null;
            SPWeb objWeb = null;
            try
            {
                objSite = new Microsoft.SharePoint.SPSite(this.options.TargetUrl);
                objWeb = objSite.OpenWeb();
                int staledaysbase = this.options.StaleBasis;
                SPList listWstaledocs = null;
                foreach (SPList list in objWeb.Lists)
                {
                    // TargetUrl must be the full list URL; a trailing slash and differing case are
                    // tolerated, encoding must match exactly.
                    if (string.Equals(this.options.TargetUrl.TrimEnd(new char[]{'/'}), objSite.MakeFullUrl(list.RootFolder.ServerRelativeUrl), StringComparison.OrdinalIgnoreCase))
                    {
                        string listTitle = list.Title;
                        string listUrl = list.RootFolder.ServerRelativeUrl;
                        listWstaledocs = list;
                        break;
                    }
                }

                documentWriter.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "Scope", "Stale Documents");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ReportName", this.options.ReportName);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebUrl", objWeb.Url);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebTitle", objWeb.Title);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListUrl", listWstaledocs.RootFolder.ServerRelativeUrl);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListTitle", listWstaledocs.Title);
                // ListItemDetails wraps one ListItemDetail per item of the matched list.
                documentWriter.WriteStartElement("ListItemDetails");
                // Items includes every item; an item without a file, such as a folder, gets an
                // empty size.
                foreach (SPListItem add in listWstaledocs.Items)
                {
                    documentWriter.WriteStartElement("ListItemDetail");

                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemUrl", add.Url);
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemName", add.Name);
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemContentType", add.ContentType.Name);
                    // The file length is divided by 1,048,576 and rounded to three places, so
                    // 2,621,440 bytes gives "2.5"; the "#.000" argument is never used as a format,
                    // so trailing zeros are not added.
                    string size = add.File == null ? string.Empty : "" + double.Parse(String.Format(Math.Round(Convert.ToDouble(add.File.TotalLength) / 1048576, 3).ToString(), "#.000"));
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemSize", size);
                    // Author and Editor are written as the string form of the raw field values.
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemAuthor", add["Author"].ToString());
                    yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemEditor", add["Editor"].ToString());
                    // Modified is passed as an object, so its text depends on how
                    // yVY51.XmlHelper.WriteElement writes object values.
                    yVY51.XmlHelper.WriteElement<object>(documentWriter, "ListItemLastModified", add["Modified"]);
                    documentWriter.WriteEndElement();
                }
                documentWriter.WriteEndElement();

                documentWriter.WriteEndElement();
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("StaleDocumentsDataCollector", "OnCollect", new string[] { exc.Message });
            }
            finally
            {
                documentWriter.Flush();
                documentWriter.Close();

                ActivityBuffer.MessageStream.Position = 0;
                // Disposed after the writer is closed; the null checks cover a failure before the
                // site or web was opened.
                if (objWeb != null) objWeb.Dispose();
                if (objSite != null) objSite.Dispose();
            }
            // True even when the catch above ran.
            return true;
        }
    }
}
