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

    internal partial class LargeSizeSiteCollector : DataCollectorBase
    {
        private ReportRequestManager My_Request;
        private StorageInspector _objSPFarmMgmt;
        private SPWebApplication _webApp;

        internal LargeSizeSiteCollector(ReportRequestManager request) : base("LargeSizeSiteDataCollector", request)
        {
            this._objSPFarmMgmt = new StorageInspector();
            this.My_Request = request;
        }

        private void EnumerateSites(SPWeb objweb)
        {
            try
            {
                this.GetWebInfo(objweb, this._webApp);
                foreach (SPWeb web in objweb.Webs)
                {
                    this.GetWebInfo(web, this._webApp);
                    web.Dispose();
                }
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeSizeSiteDataCollector", "EnumerateSites", new string[] { objweb.Url, exception.Message });
            }
        }

        private void GetWebInfo(SPWeb oWeb, SPWebApplication oWebApp)
        {
            try
            {
                MessageWriter.WriteStartElement("WebInfo");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "url", oWeb.Url);
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "title", oWeb.Title);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "noOfList", oWeb.Lists.Count);
                XmlWriterExtensions.WriteElement<int>(MessageWriter, "noOfSubWebs", oWeb.Webs.Count);
                double webSize = this._objSPFarmMgmt.GetWebSize(oWeb, oWebApp);
                webSize = Math.Round((double)(webSize / 1048576), 3);
                XmlWriterExtensions.WriteElement<double>(MessageWriter, "size", webSize);
                MessageWriter.WriteEndElement();
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeSizeSiteDataCollector", "GetWebInfo", new string[] { oWeb.Url, exception.Message });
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
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "Scope", "Large Storage Sites");
                XmlWriterExtensions.WriteElement<string>(MessageWriter, "ReportName", this.My_Request.ReportTitle);
                if (num == 1)
                {
                    this.GetWebInfo(objweb, this._webApp);
                }
                else if (num == 2)
                {
                    this.EnumerateSites(objweb);
                }
                MessageWriter.WriteEndElement();
            }
            catch (Exception exception)
            {
                ErrorLogHost.ErrorLogger.GetLogger().WriteError("LargeSizeSiteDataCollector", "OnCollect", new string[] { exception.Message });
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
