/*
 * Writes a version report for the document library whose URL is options.TargetUrl. OnCollect opens
 * the site and web at that URL, picks the matching list and emits a Data element with the web and
 * list details. It then writes one ListItemDetail per file in the library's root folder, with a
 * VersionDetail for each item version. The writer is flushed and closed and the activity stream
 * rewound in finally, and OnCollect returns true whether or not collection failed, with any
 * failure only logged.
 */
using System;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;

namespace ReportCollectors
{
    internal partial class DocumentVersionsCollector : BuiltInCollectors.CollectorBase
    {
        internal DocumentVersionsCollector(yVY51.CollectionOptions scope)
            : base("DocumentVersionsDataCollector", scope)
        {
            spHelper = new f.SharePointHelper();
            this.options = scope;
        }

        /// <summary>
        /// OnCollect data collection
        /// </summary>
        protected override bool OnCollect()
        {
            try
            {
                // No user token is used here, so reads run with the process identity.
                using (SPSite objSite = new Microsoft.SharePoint.SPSite(this.options.TargetUrl))
                using (SPWeb objWeb = objSite.OpenWeb())
                {
                SPList listWstaledocs=null;
                int staledaysbase = this.options.StaleBasis;
                foreach (SPList list in objWeb.Lists)
                {
                    // The first list whose full root-folder URL equals TargetUrl, ignoring case
                    // and any trailing slashes on TargetUrl, is used.
                    if (string.Equals(this.options.TargetUrl.TrimEnd(new char[] { '/' }), objSite.MakeFullUrl(list.RootFolder.ServerRelativeUrl), StringComparison.OrdinalIgnoreCase))
                    {
                        string listTitle = list.Title;
                        string listUrl = list.RootFolder.ServerRelativeUrl;
                        listWstaledocs = list;
                        break;
                    }
                }

                documentWriter.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "Scope", "Document Versions");
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ReportName", this.options.ReportName);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebUrl", objWeb.Url);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "WebTitle", objWeb.Title);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListUrl", listWstaledocs.RootFolder.ServerRelativeUrl);
                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListTitle", listWstaledocs.Title);
                documentWriter.WriteStartElement("ListItemDetails");

                SPFolder spFolder = listWstaledocs.RootFolder;

                // SPFolder.Files holds only the files directly in the root folder, so documents in
                // subfolders are not listed.
                if (spFolder != null)
                    {
                        if (spFolder.Exists)
                        {
                            foreach (SPFile splFile in spFolder.Files)
                            {
                                documentWriter.WriteStartElement("ListItemDetail");
                                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemUrl", splFile.Url);
                                yVY51.XmlHelper.WriteElement<string>(documentWriter, "ListItemName", splFile.Name);
                                // SPFile.Versions leaves out the current version, hence the +1: a
                                // file with 3 earlier versions reports 4.
                                yVY51.XmlHelper.WriteElement<int>(documentWriter, "ListItemVersionCount", splFile.Versions.Count + 1);
                                SPListItem spItem = splFile.Item;
                                SPFileVersionCollection spVersions = splFile.Versions;
                                // One detail per item version.
                                foreach (SPListItemVersion spFileHist in spItem.Versions)
                                {
                                    // Same MB rounding as the stale reports, using the version's
                                    // length.
                                    string size = "" + double.Parse(String.Format(Math.Round(Convert.ToDouble(spFileHist.FileVersion != null ? spFileHist.FileVersion.Size : splFile.TotalLength) / 1048576, 3).ToString(), "#.000"));
                                        documentWriter.WriteStartElement("VersionDetail");
                                        yVY51.XmlHelper.WriteElement<string>(documentWriter, "VersionID", spFileHist.VersionLabel);
                                        // Size is the version's length, or the file's current
                                        // TotalLength when the version has no file version,
                                        // divided by 1,048,576 and rounded to three places. For
                                        // example, 1,572,864 bytes gives "1.5", because the format
                                        // string holds no placeholder and trailing zeros are not
                                        // added.
                                        yVY51.XmlHelper.WriteElement<string>(documentWriter, "VersionSize", size);
                                        yVY51.XmlHelper.WriteElement<string>(documentWriter, "VersionAuthor", spFileHist.CreatedBy.User.LoginName);
                                        // CreatedOn and VersionLastModified both carry the
                                        // version's Created time.
                                        yVY51.XmlHelper.WriteElement<DateTime>(documentWriter, "CreatedOn", spFileHist.Created);
                                        yVY51.XmlHelper.WriteElement<DateTime>(documentWriter, "VersionLastModified", spFileHist.Created);
                                        documentWriter.WriteEndElement();
                                    }
                                // Closes ListItemDetail; the next two end calls close
                                // ListItemDetails and then Data.
                                documentWriter.WriteEndElement();
                            }
                        }
                }
                documentWriter.WriteEndElement();
                documentWriter.WriteEndElement();
                }
            }
            catch (Exception exc)
            {
                Logging.LogManager.ActiveLogWriter.WriteLine("DocumentVersionsDataCollector", "OnCollect", new string[] { exc.Message });
            }
            finally
            {
                documentWriter.Flush();
                documentWriter.Close();

                // Rewinding lets the buffered output be read from its start.
                ActivityBuffer.MessageStream.Position = 0;
            }
            return true;
        }
    }
}
