extern alias agent;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using agent::AgentCore;
using agent::BririVan;
using agent::BririVan.Models;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Xunit;

namespace SPInsight.Tests.AgentService
{
    /// <summary>
    /// The agent's jobs, each through the request manager as the broadcast service calls it, on a
    /// small farm loaded into the SharePoint stand-in.
    /// </summary>
    [Collection("Agent service farm")]
    public class AgentJobTests
    {
        internal const string FarmXml = @"<Farm Name='TestFarm' BuildVersion='16.0.4351.1000'>
  <Server Name='SP01' Role='SingleServerFarm' />
  <CentralAdministration Url='http://sp01:2013'>
    <ContentDatabase Name='AdminContent' Server='SQL01' />
    <Site Url='/' Title='Central Administration' Template='CENTRALADMIN#0' Owner='CONTOSO\spadmin' />
  </CentralAdministration>
  <WebApplication Name='Intranet' Url='http://intranet' ApplicationPool='IntranetPool'>
    <ContentDatabase Name='WSS_Content' Server='SQL01' />
    <Site Url='/' Title='Intranet Home' Template='STS#0' Owner='CONTOSO\spadmin'>
      <User Login='CONTOSO\jane' Name='Jane Doe' Email='jane@contoso.com' />
      <List Title='Documents' Template='DocumentLibrary' Url='Shared Documents'>
        <File Name='Budget.xlsx' Size='8192' />
      </List>
      <Web Url='hr' Title='Human Resources' Template='STS#0' />
    </Site>
  </WebApplication>
</Farm>";

        public AgentJobTests()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(FarmXml));
            // Tests begin behind the licence check: no check has run in this state yet.
            Product.IsEvalPeriodExpired = false;
        }

        internal static SPSite Site() { return new SPSite("http://intranet"); }

        /// <summary>Runs one request through the request manager and returns what the client is sent.</summary>
        internal static List<XElement> Run(string request)
        {
            CallbackRecorder callback = new CallbackRecorder();
            ReportRequestManager manager = new ReportRequestManager(new MemoryStream(Encoding.UTF8.GetBytes(request)), callback);
            manager.ProcessRequest();
            return callback.Messages;
        }

        internal static XElement DataOf(List<XElement> messages, string scope)
        {
            return messages.FirstOrDefault(m => (string)m.Element("Scope") == scope);
        }

        [Fact]
        public void GetFarm_sends_the_farm_and_its_servers()
        {
            XElement data = DataOf(Run("<AgentMessage><Job Name='Get-Farm' /><JobId>3</JobId><Settings>Full</Settings></AgentMessage>"), "Farm");

            Assert.NotNull(data);
            Assert.Equal("TestFarm", (string)data.Element("Farm").Element("Name"));
            Assert.Contains(data.Descendants("Server"), s => (string)s.Element("Name") == "SP01");
        }

        [Fact]
        public void Two_requests_that_arrive_together_are_both_answered()
        {
            // As the desktop asks for User Visits: two requests that arrive together run at once,
            // each on a thread and a request manager of its own, each with an activity log of its own.
            string request = "<AgentMessage><Job Name='Get-WebInstanceID' /><ReportName>User Visits</ReportName><JobId>14</JobId><Url>http://intranet</Url><User>1</User></AgentMessage>";
            List<XElement>[] answers = new List<XElement>[2];
            System.Threading.Barrier together = new System.Threading.Barrier(2);
            System.Threading.Thread[] requests = answers.Select((a, i) => new System.Threading.Thread(() => { together.SignalAndWait(); answers[i] = Run(request); })).ToArray();
            Array.ForEach(requests, w => w.Start());
            Array.ForEach(requests, w => w.Join());

            Assert.NotNull(DataOf(answers[0], "WebInstanceID"));
            Assert.NotNull(DataOf(answers[1], "WebInstanceID"));
        }

        [Fact]
        public void GetWebApplication_sends_the_requested_web_application_down_to_its_list_items()
        {
            List<XElement> messages = Run("<AgentMessage><Job Name='Get-WebApplication' SiteURL='http://intranet' /><JobId>9</JobId><User>1</User>" +
                "<Scope>Full</Scope><Settings>Full</Settings><JobType>FullInventory</JobType></AgentMessage>");

            XElement data = DataOf(messages, "WebApplication");
            Assert.NotNull(data);
            Assert.Contains("IntranetPool", data.ToString());
            Assert.Contains(messages, m => (string)m.Element("Scope") == "ListItem" && m.ToString().Contains("Budget.xlsx"));
        }

        [Fact]
        public void GetWebApplication_reports_the_zone_remote_API_setting_not_the_designer_flag()
        {
            SPWebApplication app = SPWebApplication.Lookup(new Uri("http://intranet"));
            app.IisSettings[SPUrlZone.Default].ClientObjectModelRequiresUseRemoteAPIsPermission = false;

            XElement data = DataOf(Run("<AgentMessage><Job Name='Get-WebApplication' SiteURL='http://intranet' /><JobId>9</JobId><User>1</User>" +
                "<Scope>WebApplication</Scope><Settings>Full</Settings><JobType>FullInventory</JobType></AgentMessage>"), "WebApplication");

            Assert.Equal("False", (string)data.Descendants("AllowClientObjectModelRequiresUserRemoteAPIsPermission").Single());
        }

        [Fact]
        public void GetProvision_checks_the_licence_and_a_refused_licence_stops_the_agent()
        {
            List<XElement> provision = Run("<AgentMessage><Job Name='Get-Provision' /><JobId>1</JobId><ServerName>AGENT1</ServerName><Port>8733</Port></AgentMessage>");
            List<XElement> next = Run("<AgentMessage><Job Name='Get-Farm' /><JobId>10</JobId><ReportName>Farm</ReportName></AgentMessage>");

            // The licence stand-in refuses: nothing is sent, and every later job only answers Completed.
            Assert.Null(DataOf(provision, "Provision"));
            Assert.Single(next);
            Assert.Equal("Completed", (string)next[0].Element("Scope"));
        }

        [Fact]
        public void GetSiteCollection_walks_the_site_and_sends_each_web()
        {
            Guid rootId;
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb()) rootId = web.ID;

            List<XElement> messages = Run("<AgentMessage><Job Name='Get-SiteCollection' SiteURL='http://intranet' WebId='" + rootId +
                "' IsRootWeb='true' isSource='true' /><JobId>4</JobId><User>1</User><JobType>BuiltIn</JobType><Settings>Full</Settings></AgentMessage>");

            Assert.Contains(messages, m => (string)m.Element("Scope") == "CalculateCountStatus" && (string)m.Element("ListName") == "Documents");
            List<string> webs = messages.Where(m => (string)m.Element("Scope") == "Web").Select(m => m.ToString()).ToList();
            Assert.Contains(webs, w => w.Contains("Intranet Home"));
            Assert.Contains(webs, w => w.Contains("Human Resources"));
        }

        [Fact]
        public void GetLists_sends_the_lists_of_every_web_of_the_site_collection()
        {
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb("hr")) web.Lists.Add("Policies", "", SPListTemplateType.GenericList);

            // As the task runner sends it for a GetList task: the site collection's URL, no web or list.
            List<XElement> messages = Run("<AgentMessage><Header><JobId>13</JobId></Header><Body><Job Name='Get-Lists' SiteURL='http://intranet' /><Scope>SiteCollection</Scope>" +
                "<JobType>BuiltIn</JobType><ReportName>GetList</ReportName><Exceptional>Lists</Exceptional><User>1</User><Settings>Lists</Settings></Body></AgentMessage>");

            List<XElement> lists = messages.Where(m => (string)m.Element("Scope") == "List").ToList();
            Assert.Contains(lists, l => (string)l.Element("SiteUrl") == "http://intranet" && l.ToString().Contains("Documents"));
            Assert.Contains(lists, l => (string)l.Element("SiteUrl") == "http://intranet/hr" && l.ToString().Contains("Policies"));
        }

        [Fact]
        public void GetList_sends_the_list_when_the_optional_isSource_is_left_out()
        {
            Guid webId, listId;
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb()) { webId = web.ID; listId = web.Lists["Documents"].ID; }

            // As the task runner sends a list snapshot, less isSource, which the other jobs take as optional.
            List<XElement> messages = Run("<AgentMessage><Job Name='Get-List' SiteURL='http://intranet' WebId='" + webId + "' UserId='1' ListId='" + listId +
                "' /><JobId>15</JobId><ReportName>blank</ReportName><JobType>SnapShot-List</JobType><Scope>List</Scope><Settings>Full</Settings></AgentMessage>");

            Assert.Contains(messages, m => (string)m.Element("Scope") == "List" && m.ToString().Contains("Documents"));
        }

        [Fact]
        public void GetLists_sends_how_many_columns_each_view_aggregates()
        {
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb())
                web.Lists["Documents"].Views.Add("Totals", null, "", 30, true, false).Aggregations = "<FieldRef Name='Title' Type='COUNT' /><FieldRef Name='FileLeafRef' Type='COUNT' />";

            List<XElement> messages = Run("<AgentMessage><Header><JobId>15</JobId></Header><Body><Job Name='Get-Lists' SiteURL='http://intranet' /><Scope>SiteCollection</Scope>" +
                "<JobType>BuiltIn</JobType><ReportName>GetList</ReportName><Exceptional>Lists</Exceptional><User>1</User><Settings>Lists,Views</Settings></Body></AgentMessage>");

            XElement view = messages.Where(m => (string)m.Element("Scope") == "List").SelectMany(m => m.Descendants("View")).First(v => (string)v.Element("Title") == "Totals");
            Assert.Equal("2", (string)view.Element("ColumnsUsedInThisView"));
        }

        [Fact]
        public void GetWeb_sends_the_web_with_its_content_types()
        {
            Guid webId;
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb()) webId = web.ID;

            XElement data = DataOf(Run("<AgentMessage><Job Name='Get-Web' /><SiteURL>http://intranet</SiteURL><WebId>" + webId +
                "</WebId><JobId>7</JobId><User>1</User><Settings>Full</Settings></AgentMessage>"), "Web");

            Assert.NotNull(data);
            Assert.Contains(data.Descendants("ContentType"), c => (string)c.Element("Name") == "Document" && (string)c.Element("Parent") == "Item");
        }

        [Fact]
        public void GetWeb_sends_a_running_workflow_with_its_task_inside_it()
        {
            // A task not yet done: it has no due date and no outcome.
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(FarmXml.Replace("<Web Url='hr' Title='Human Resources' Template='STS#0' />", "<Web Url='hr' Title='Human Resources' Template='STS#0'>" +
                "<WorkflowAssociation Name='Site Review'><Workflow Initiator='CONTOSO\\jane'><Task Title='Review the site' AssignedTo='CONTOSO\\jane' Status='Not Started' /></Workflow></WorkflowAssociation></Web>")));
            Guid webId;
            using (SPSite site = Site()) using (SPWeb web = site.OpenWeb("hr")) webId = web.ID;

            XElement data = DataOf(Run("<AgentMessage><Job Name='Get-Web' /><SiteURL>http://intranet</SiteURL><WebId>" + webId +
                "</WebId><JobId>7</JobId><User>1</User><Settings>Full</Settings></AgentMessage>"), "Web");

            XElement workflow = data.Descendants("Workflow").Single();
            Assert.Equal("Site Review", (string)workflow.Element("WorkflowName"));
            Assert.Equal(new[] { "TaskTitle", "TaskAssignedTo", "DueDate", "TaskStatus", "Outcome" },
                workflow.Element("WorkFlowTasks").Elements().Single().Elements().Select(e => e.Name.LocalName));
            // What the web sends after its workflows stays outside them.
            Assert.Equal("WorkFlowTasks", workflow.Elements().Last().Name.LocalName);
        }

        [Fact]
        public void GetSiteColumns_sends_every_web_of_every_web_application()
        {
            List<XElement> messages = Run("<AgentMessage><Job Name='Get-SiteColumns' /><JobId>11</JobId><User>1</User><JobType>BuiltIn</JobType>" +
                "<ReportName>SiteColumns</ReportName><Settings>Full</Settings></AgentMessage>");

            List<string> webs = messages.Where(m => (string)m.Element("Scope") == "Web").Select(m => (string)m.Descendants("SiteUrl").First()).ToList();
            Assert.Equal(new[] { "http://intranet", "http://intranet/hr", "http://sp01:2013" }, webs);
            Assert.Equal("Completed", (string)messages.Last().Element("Scope"));
        }

        [Fact]
        public void Heartbeat_is_sent_every_three_seconds()
        {
            CallbackRecorder callback = new CallbackRecorder();
            new ReportRequestManager(new MemoryStream(Encoding.UTF8.GetBytes("<AgentMessage><Job Name='Initiate-HeartbeatService' /><JobId>12</JobId></AgentMessage>")), callback).ProcessRequest();

            System.Threading.Thread.Sleep(3500);
            XElement beat;
            lock (callback.Messages) beat = DataOf(callback.Messages, "Heartbeat");
            Assert.NotNull(beat);
            Assert.Equal("12", (string)beat.Element("Body").Element("JobId"));
            Assert.Equal(5, (int)beat.Element("Body").Element("HealthIndex"));
        }

        [Fact]
        public void AuditSettings_update_sets_the_requested_flags_on_the_site()
        {
            Run("<AgentMessage><Job Name='Audit' /><JobId>6</JobId><User>1</User><AuditUrl>http://intranet</AuditUrl>" +
                "<CheckView>true</CheckView><CheckDelete>true</CheckDelete><DoNotOverWrite>false</DoNotOverWrite></AgentMessage>");

            using (SPSite site = Site())
            {
                SPAuditMaskType flags = site.Audit.AuditFlags;
                Assert.True(flags.HasFlag(SPAuditMaskType.View));
                Assert.True(flags.HasFlag(SPAuditMaskType.Delete));
                Assert.False(flags.HasFlag(SPAuditMaskType.Update));
            }
        }

        [Fact]
        public void IISAutoConfigSettings_sends_each_server_log_folder_as_a_share()
        {
            string config = Path.Combine(Path.GetTempPath(), "part005-applicationHost.config");
            File.WriteAllText(config, "<configuration><system.applicationHost><sites><site name='Intranet' id='2'>" +
                "<logFile directory='%SystemDrive%\\inetpub\\logs\\LogFiles' /></site></sites></system.applicationHost></configuration>");
            Environment.SetEnvironmentVariable("IIS_APPLICATIONHOST_CONFIG", config);
            try
            {
                XElement data = DataOf(Run("<AgentMessage><Job Name='IISAutoConfigSettings' /><JobId>8</JobId><agentName>AGENT1</agentName></AgentMessage>"), "IISSettingsAutoConfig");

                XElement info = data.Element("IISInfo");
                Assert.Equal("SP01", (string)info.Element("FrontEndName"));
                Assert.Equal(@"\\SP01\C$\inetpub\logs\LogFiles", (string)info.Element("Location"));
                Assert.Equal("AGENT1", (string)info.Element("AgentName"));
            }
            finally
            {
                Environment.SetEnvironmentVariable("IIS_APPLICATIONHOST_CONFIG", null);
            }
        }
    }

    /// <summary>The client end of the callback contract: keeps every message it is sent.</summary>
    internal sealed class CallbackRecorder : Pelvera.SPInsight.Core.Communication.IBroadcastServiceCallback
    {
        internal readonly List<XElement> Messages = new List<XElement>();

        public void OnNotificationSend(Stream data)
        {
            data.Position = 0;
            lock (Messages) Messages.Add(XElement.Load(data));
        }

        public void OnActivityLog(Stream data)
        {
            data.Dispose();
        }

        public void Dispose()
        {
        }
    }

    [CollectionDefinition("Agent service farm", DisableParallelization = true)]
    public class AgentServiceFarmCollection
    {
    }
}
