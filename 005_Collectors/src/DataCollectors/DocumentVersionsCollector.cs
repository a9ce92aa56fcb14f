namespace DataCollectors
{
    using FileWatching;
    using Progress;
    using DataCollection;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using System;
    using System.Xml.XPath;
    using AgentCore;

    internal partial class DocumentVersionsCollector : DataCollectorBase
    {
        private ReportRequestManager My_Request;
        private StorageInspector _objSPFarmMgmt;
        private SPWebApplication _webApp;

        internal DocumentVersionsCollector(ReportRequestManager request) : base("DocumentVersionsDataCollector", request)
        {
            this._objSPFarmMgmt = new StorageInspector();
            this.My_Request = request;
        }

        protected override bool OnCollect()
        {
            SPSite objSite = null;
            SPWeb objWeb = null;
            try
            {
                objSite = new SPSite(this.My_Request.Url);
                objWeb = objSite.OpenWeb();
                int thresholdValue = this.My_Request._thresholdValue;
                string str = this.My_Request.Url;
                SPList list = null;
                
                foreach (SPList list1 in objWeb.Lists)
                {
                    if (string.Equals(this.My_Request.Url.TrimEnd(new char[] { '/' }), new Uri(objWeb.Url).GetLeftPart(UriPartial.Authority) + list1.RootFolder.ServerRelativeUrl, StringComparison.OrdinalIgnoreCase))
                    {
                        string title1 = list1.Title;
                        string serverRelativeUrl1 = list1.RootFolder.ServerRelativeUrl;
                        list = list1;
                        break;
                    }
                }
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "Document Versions");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ReportName", this.My_Request.ReportTitle);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebUrl", objWeb.Url);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebTitle", objWeb.Title);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ListUrl", list.RootFolder.ServerRelativeUrl);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ListTitle", list.Title);
                MessageWriter.WriteStartElement("ListItemDetails");
                SPFolder rootFolder = list.RootFolder;
                if ((rootFolder != null) && rootFolder.Exists)
                {
                    foreach (SPFile file in rootFolder.Files)
                    {
                        MessageWriter.WriteStartElement("ListItemDetail");
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ListItemUrl", file.Url);
                        XmlWriterExtensions.WriteElement<string>(MessageWriter, "ListItemName", file.Name);
                        XmlWriterExtensions.WriteElement<int>(MessageWriter, "ListItemVersionCount", file.Versions.Count + 1);
                        SPListItem item = file.Item;
                        SPFileVersionCollection versions = file.Versions;
                        foreach (object obj2 in item.Versions)
                        {
                            SPListItemVersion item2 = (SPListItemVersion)obj2;
                            SPFileVersion version = versions.GetVersionFromLabel(item2.VersionLabel);
                            string str3 = double.Parse(string.Format(Math.Round((Convert.ToDouble(version != null ? version.Size : file.TotalLength) / 1048576), 3).ToString(), "#.000")) + "";
                            MessageWriter.WriteStartElement("VersionDetail");
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionID", item2.VersionLabel);
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionSize", str3);
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionAuthor", item2.CreatedBy.User.LoginName);
                            XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "CreatedOn", item2.Created);
                            XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "VersionLastModified", item2.Created);
                            MessageWriter.WriteEndElement();
                        }
                        MessageWriter.WriteEndElement();
                    }
                }
                MessageWriter.WriteEndElement();
                MessageWriter.WriteEndElement();

            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("DocumentVersionsDataCollector", "OnCollect", new string[] { exception.Message });
            }
            finally
            {
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0L;
                if (objWeb != null) objWeb.Dispose();
                if (objSite != null) objSite.Dispose();
            }
            return true;
        }
    }
}
