using System;
using System.IO;
using System.Linq;
using System.Xml.XPath;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    public class CallbackImportTests
    {
        // The Data element the agent's farm collector sends (FarmDataCollector), shortened.
        private const string FarmMessage =
            "<Data><Scope>Farm</Scope><Farm><JobId>42</JobId><Id>6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11</Id>" +
            "<Name>SharePoint_Config</Name><CanRenameOnRestore>False</CanRenameOnRestore><CanUpgrade>True</CanUpgrade>" +
            "<DisplayName>SharePoint_Config</DisplayName><DiskSizeRequired>0</DiskSizeRequired>" +
            "<DaysBeforePasswordExpirationToSendEmail>5</DaysBeforePasswordExpirationToSendEmail><IsBackwardsCompatible>True</IsBackwardsCompatible>" +
            "<PersistedFileChunkSize>4194304</PersistedFileChunkSize><Status>Online</Status><TypeName>SPFarm</TypeName><Version>15.0.4569.1000</Version>" +
            "<Servers><Server><Name>WFE1</Name><Id>0a6b7d1e-8f7c-4b0a-9d5e-2c3b4a5d6e7f</Id><Role>WebFrontEnd</Role><CanUpgrade>True</CanUpgrade><IsBackwardsCompatible>True</IsBackwardsCompatible><NeedsUpgrade>False</NeedsUpgrade></Server></Servers>" +
            "</Farm></Data>";

        [Fact]
        public void FarmMessageBecomesTheFarmRecordWithItsServers()
        {
            DCy4H.XmlDataCollector collector = new DCy4H.XmlDataCollector();
            XPathDocument document = new XPathDocument(new StringReader(FarmMessage));

            Pelvera.SPInsight.Core.Models.DataModels.Farm farm = collector.AddFarmtoDataBase(document);

            Assert.Equal(42, farm.JobId);
            Assert.Equal(new Guid("6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11"), farm.Id);
            Assert.True(farm.CanUpgrade);
            Assert.Equal("SharePoint 2013", farm.GetCompatibility());
            Assert.Equal("WFE1", farm.Servers.Single().Name);
        }

        [Fact]
        public void WebMessageKeepsTheDetailsOfAColumnWhoseNameHoldsAnApostrophe()
        {
            const string webMessage =
                "<Data><Scope>Web</Scope><JID>7</JID><Web><JobId>7</JobId><Site>6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11</Site>" +
                "<Fields><Field><Name>Owner's Name</Name><InternalName>OwnerName</InternalName></Field>" +
                "<Field><Name>Status</Name><InternalName>Status</InternalName></Field></Fields></Web></Data>";
            DCy4H.XmlDataCollector collector = new DCy4H.XmlDataCollector();

            Pelvera.SPInsight.Core.Models.DataModels.Web web = collector.AddWebtoDataBase(new XPathDocument(new StringReader(webMessage)));

            Assert.Equal(new[] { "OwnerName", "Status" }, web.WebFields.Select(f => f.InternalName).ToArray());
        }

        [Fact]
        public void ListMessageKeepsTheWebPartsAfterOneWhoseNameHoldsAnApostrophe()
        {
            const string listMessage =
                "<Data><Scope>List</Scope><JID>7</JID><SiteUrl>http://sharepoint.local/sites/demo</SiteUrl><List><Title>Tasks</Title>" +
                "<ListWebPart><WebPartName>Manager's Tasks</WebPartName><WebPartType>Out of box</WebPartType></ListWebPart>" +
                "<ListWebPart><WebPartName>Tasks</WebPartName><WebPartType>Custom</WebPartType></ListWebPart></List></Data>";
            DCy4H.XmlDataCollector collector = new DCy4H.XmlDataCollector();

            Pelvera.SPInsight.Core.Models.DataModels.List list = collector.AddListtoDataBase(new XPathDocument(new StringReader(listMessage)));

            Assert.Equal(new[] { "Out of box", "Custom" }, list.ListWebParts.Select(p => p.WebPartType).ToArray());
        }

        [Fact]
        public void WebMessageKeepsThePagesAndWorkflowsAfterOneWhoseNameHoldsAnApostrophe()
        {
            const string webMessage =
                "<Data><Scope>Web</Scope><JID>7</JID><Web><JobId>7</JobId><Site>6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11</Site>" +
                "<WebParts><WebPart><WebPartName>Manager's Page.aspx</WebPartName><WebPartTitle>Manager's Page</WebPartTitle></WebPart>" +
                "<WebPart><WebPartName>Home.aspx</WebPartName><WebPartTitle>Home</WebPartTitle></WebPart></WebParts>" +
                "<Workflows><Workflow><WorkflowName>Manager's Approval</WorkflowName><WorkflowStatus>Running</WorkflowStatus></Workflow>" +
                "<Workflow><WorkflowName>Review</WorkflowName><WorkflowStatus>Completed</WorkflowStatus></Workflow></Workflows></Web></Data>";
            DCy4H.XmlDataCollector collector = new DCy4H.XmlDataCollector();

            Pelvera.SPInsight.Core.Models.DataModels.Web web = collector.AddWebtoDataBase(new XPathDocument(new StringReader(webMessage)));

            Assert.Equal(new[] { "Manager's Page", "Home" }, web.SiteWebParts.Select(p => p.WebPartTitle).ToArray());
            Assert.Equal(new[] { "Running", "Completed" }, web.Workflows.Select(w => w.WorkflowStatus).ToArray());
        }

        [Fact]
        public void SiteCollectionMessageKeepsTheQuotaWarningNoticeApartFromTheExceededNotice()
        {
            const string siteMessage =
                "<Data><Scope>SiteCollection</Scope><SiteCollection><JobId>7</JobId><AllowAnonomous>False</AllowAnonomous>" +
                "<AverageResourceUsage>0</AverageResourceUsage><CanUpgrade>True</CanUpgrade><Id>6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11</Id>" +
                "<ReadOnly>False</ReadOnly><ResouecQuotaExceededNotificationSent>False</ResouecQuotaExceededNotificationSent>" +
                "<ResourceQuotaExceeded>False</ResourceQuotaExceeded><ResourceQuotaWarningNotificationSent>True</ResourceQuotaWarningNotificationSent>" +
                "</SiteCollection></Data>";
            DCy4H.XmlDataCollector collector = new DCy4H.XmlDataCollector();

            Pelvera.SPInsight.Core.Models.DataModels.SiteCollection site = collector.AddSiteCollectiontoDataBase(new XPathDocument(new StringReader(siteMessage)));

            Assert.Equal("False", site.ResouecQuotaExceededNotificationSent);
            Assert.Equal("True", site.ResourceQuotaWarningNotificationSent);
        }
    }
}
