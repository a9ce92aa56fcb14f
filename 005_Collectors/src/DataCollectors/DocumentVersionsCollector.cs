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
            try
            {
                SPWeb objWeb = new SPSite(this.My_Request.Url).OpenWeb();
                int thresholdValue = this.My_Request._thresholdValue;
                string str = this.My_Request.Url;
                SPList list = null;
                
                foreach (SPList list1 in objWeb.Lists)
                {
                    if (this.My_Request.Url.TrimEnd(new char[] { '/' }) == (list1.RootFolder.ParentWeb.Url + list1.RootFolder.ServerRelativeUrl))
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
                            string str3 = double.Parse(string.Format(Math.Round((Convert.ToDouble(file.TotalLength) / 1048576), 3).ToString(), "#.000")) + "";
                            MessageWriter.WriteStartElement("VersionDetail");
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionID", file.MajorVersion + "." + file.MinorVersion);
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionSize", str3);
                            XmlWriterExtensions.WriteElement<string>(MessageWriter, "VersionAuthor", file.Author.LoginName);
                            XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "CreatedOn", file.TimeCreated);
                            XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "VersionLastModified", file.TimeLastModified);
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
            }
            return true;
        }
    }
}
