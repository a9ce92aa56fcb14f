namespace DataCollectors
{
    using FileWatching;
    using Progress;
    using DataCollection;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Administration;
    using System;
    using System.Web;
    using System.Xml.XPath;
    using AgentCore;

    internal partial class LargeStorageListsCollector : DataCollectorBase
    {
        private ReportRequestManager My_Request;
        private StorageInspector _objSPFarmMgmt;
        private SPWebApplication _webApp;

        internal LargeStorageListsCollector(ReportRequestManager request) : base("LargeStorageListsDataCollector", request)
        {
            this._objSPFarmMgmt = new StorageInspector();
            this.My_Request = request;
        }

        private void EnumerateLists(SPWeb oWeb)
        {
            try
            {
                MessageWriter.WriteStartElement("WebInfo");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebUrl", oWeb.Url);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "WebTitle", oWeb.Title);
                foreach (SPList list in oWeb.Lists)
                {
                    MessageWriter.WriteStartElement("ListInfo");
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Url", list.RootFolder.ServerRelativeUrl);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "Name", list.Title);
                    double listStorage = this._objSPFarmMgmt.GetListStorage(oWeb, list);
                    listStorage = double.Parse(string.Format(Math.Round((double)(listStorage / 1048576), 3).ToString(), "#.000"));
                    XmlWriterExtensions.WriteElement<double>(MessageWriter, "Size", listStorage);
                    XmlWriterExtensions.WriteElement<int>(MessageWriter, "ListItemsCount", list.ItemCount);
                    XmlWriterExtensions.WriteElement<string>(MessageWriter, "CreatedBy", list.Author.Name);
                    XmlWriterExtensions.WriteElement<DateTime>(MessageWriter, "LastModifiedDate", list.LastItemModifiedDate);
                    MessageWriter.WriteEndElement();
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeStorageListsDataCollector", "EnumerateLists", new string[] { oWeb.Url, exception.Message });
            }
        }

        private void EnumerateSites(SPWeb objweb)
        {
            try
            {
                this.EnumerateLists(objweb);
                foreach (SPWeb web in objweb.GetSubwebsForCurrentUser())
                {
                    this.EnumerateLists(web);
                    web.Dispose();
                }
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeStorageListsDataCollector", "EnumerateSites", new string[] { objweb.Url, exception.Message });
            }
        }

        protected override bool OnCollect()
        {
            SPSite objsite = null;
            SPWeb objweb = null;
            try
            {
                objsite = new SPSite(this.My_Request.Url);
                objweb = objsite.OpenWeb();
                int num = this.My_Request._thresholdValue;
                string decode = HttpUtility.UrlDecode(this.My_Request.Url);
                SPUrlZone urlZone = this._objSPFarmMgmt.GetUrlZone(this.My_Request.Url);
                this._webApp = SPWebApplication.Lookup(new Uri(decode));
                string originalString = this._webApp.GetResponseUri(urlZone).OriginalString;
                MessageWriter.WriteStartElement("Data");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "Large Storage Lists");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ReportName", this.My_Request.ReportTitle);
                if (num == 1)
                {
                    this.EnumerateLists(objweb);
                }
                else if (num == 2)
                {
                    this.EnumerateSites(objweb);
                }
                MessageWriter.WriteEndElement();

            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeStorageListsDataCollector", "OnCollect", new string[] { exception.Message });
            }
            finally
            {
                MessageWriter.Flush();
                MessageWriter.Close();
                Streams.MessageStream.Position = 0L;
                if (objweb != null) objweb.Dispose();
                if (objsite != null) objsite.Dispose();
            }
            return true;
        }
    }
}
