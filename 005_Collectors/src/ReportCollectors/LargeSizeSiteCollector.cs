/*
 * Reports the size and basic counts of the web at SiteURL, and optionally of its direct subwebs,
 * as XML. OnCollect opens the site and web, resolves the web application into CurrentWebApp, and
 * writes a Data element whose content depends on ExecutionCriteria. GetWebInfo writes one WebInfo
 * element per web, and EnumerateSites calls it for the opened web and each immediate child.
 * CurrentWebApp must be set before either helper runs, because both pass it to the size
 * calculation.
 */
using System;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using __nb3f9fd98a41616727d318d9b;

namespace ReportCollectors
{
    internal partial class LargeSizeSiteCollector : BuiltInCollectors.CollectorBase
    {
        internal LargeSizeSiteCollector(yVY51.CollectionOptions manager)
            : base("LargeSizeSiteDataCollector", manager)
        {
            // SizeCalculator supplies the URL zone and the web sizes used below.
            SizeCalculator = new f.SharePointHelper();
            base.SiteOptions = manager;
        }

        protected override bool OnCollect()
        {
            SPSite objSite = null;
            SPWeb objWeb = null;
            try
            {
                objSite = new SPSite(SiteOptions.SiteURL);
                objWeb = objSite.OpenWeb();
                int flag = SiteOptions.ExecutionCriteria;
                string webUrl = System.Web.HttpUtility.UrlDecode(SiteOptions.SiteURL);

                SPUrlZone UrlZone = SizeCalculator.GetUrlZone(SiteOptions.SiteURL);

                CurrentWebApp = SPWebApplication.Lookup(new System.Uri(webUrl));

                string strURL = CurrentWebApp.GetResponseUri(UrlZone).OriginalString;


                writer.WriteStartElement("Data");
                yVY51.XmlHelper.WriteElement<string>(writer, "Scope", "Large Storage Sites");
                yVY51.XmlHelper.WriteElement<string>(writer, "ReportName", SiteOptions.ReportName);
                // ExecutionCriteria 1 reports only the opened web, and 2 adds its direct subwebs
                // without going deeper. Any other value leaves Data with just Scope and
                // ReportName.
                if (flag == 1)
                {
                    GetWebInfo(objWeb, CurrentWebApp);

                }
                else if (flag == 2)
                {
                    EnumerateSites(objWeb);
                }


                writer.WriteEndElement();

            }
            catch (Exception exp)
            {

                LogManager.GetLoggingService().OnExceptionLog("LargeSizeSiteDataCollector", "OnCollect", new string[] { exp.Message });

            }
            finally
            {
                writer.Flush();
                writer.Close();
                ActivityBuffer.MessageStream.Position = 0;
                if (objWeb != null) objWeb.Dispose();
                if (objSite != null) objSite.Dispose();
            }
            // Returns true even after an exception; failures show up only in the log.
            return true;
        }

        private void EnumerateSites(SPWeb objWeb)
        {

            try
            {
                GetWebInfo(objWeb, CurrentWebApp);

                // Each subweb from Webs is disposed after use; the web passed in is disposed by
                // OnCollect. The try/finally has no catch, so an exception from one subweb ends
                // the loop and is logged by the outer catch.
                foreach (SPWeb web in objWeb.Webs)
                {
                    try
                    {
                        GetWebInfo(web, CurrentWebApp);
                    }
                    finally
                    {
                        web.Dispose();
                    }
                }

            }
            catch (Exception exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("LargeSizeSiteDataCollector", "EnumerateSites", new string[] { objWeb.Url, exp.Message });
            }
        }

        private void GetWebInfo(SPWeb objWeb, SPWebApplication webApp)
        {
            try
            {
                writer.WriteStartElement("WebInfo");
                yVY51.XmlHelper.WriteElement<string>(writer, "url", objWeb.Url);
                yVY51.XmlHelper.WriteElement<string>(writer, "title", objWeb.Title);                
                yVY51.XmlHelper.WriteElement<int>(writer, "noOfList", objWeb.Lists.Count);
                yVY51.XmlHelper.WriteElement<int>(writer, "noOfSubWebs", objWeb.Webs.Count);
                double webSize = SizeCalculator.GetWebSize( objWeb,webApp);

                // Divides by 1,048,576 and keeps three decimals, so a size of 3,670,016 becomes
                // 3.5.
                webSize = Math.Round(webSize / (1024 * 1024), 3);

                yVY51.XmlHelper.WriteElement<double>(writer, "size", webSize);
                
                writer.WriteEndElement();

            }
            catch (Exception exp)
            {
                LogManager.GetLoggingService().OnExceptionLog("LargeSizeSiteDataCollector", "GetWebInfo", new string[] { objWeb.Url, exp.Message });

            }
        }

    }
}
