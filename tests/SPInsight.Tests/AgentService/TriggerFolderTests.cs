extern alias agent;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using agent::AgentCore;
using agent::BririVan.Core;
using agent::BririVan.Models;
using Microsoft.SharePoint.Administration;
using Xunit;

namespace SPInsight.Tests.AgentService
{
    /// <summary>
    /// The service's folder watcher: a request dropped into the trigger folder is answered by an
    /// XML file in the export folder, and the request is moved to the completed folder.
    /// </summary>
    [Collection("Agent service farm")]
    public class TriggerFolderTests
    {
        // The agent sets up one request manager, and with it its folder watcher, for its whole run.
        static readonly ReportRequestManager Agent;
        static TriggerFolderTests() { Agent = new ReportRequestManager(); }

        [Fact]
        public void Request_in_trigger_folder_is_answered_in_export_folder()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(AgentJobTests.FarmXml));
            Product.IsEvalPeriodExpired = false;
            string root = new ProductDetails().Path;
            string name = "farm-" + System.Guid.NewGuid().ToString("N") + ".xml";

            File.WriteAllText(Path.Combine(root, "Trigger", name), "<AgentMessage><Job Name='Get-Farm' /><JobId>11</JobId></AgentMessage>");

            string answer = null;
            for (int i = 0; i < 100 && answer == null; i++)
            {
                Thread.Sleep(100);
                answer = Directory.GetFiles(Path.Combine(root, "Export"), name + "*.xml").FirstOrDefault();
            }
            Assert.NotNull(answer);
            Thread.Sleep(300);
            Assert.Equal("TestFarm", (string)XElement.Load(answer).Element("Farm").Element("Name"));
            Assert.True(File.Exists(Path.Combine(root, "Completed", name)));
        }

        [Fact]
        public void Two_requests_dropped_together_are_each_answered_under_their_own_name()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(AgentJobTests.FarmXml));
            Product.IsEvalPeriodExpired = false;
            string root = new ProductDetails().Path;
            string[] names = { "web-" + System.Guid.NewGuid().ToString("N") + ".xml", "web-" + System.Guid.NewGuid().ToString("N") + ".xml" };
            for (int i = 0; i < 2; i++)
            {
                File.WriteAllText(Path.Combine(root, names[i]), "<AgentMessage><Job Name='Get-WebInstanceID' /><ReportName>User Visits</ReportName><JobId>" + (20 + i) + "</JobId><Url>http://intranet</Url><User>1</User></AgentMessage>");
            }
            foreach (string name in names)
            {
                File.Move(Path.Combine(root, name), Path.Combine(root, "Trigger", name));
            }

            for (int i = 0; i < 100 && !names.All(n => File.Exists(Path.Combine(root, "Completed", n))); i++)
            {
                Thread.Sleep(100);
            }
            Thread.Sleep(300);
            Assert.Equal(new[] { "20", "21" }, names.Select(n => Directory.GetFiles(Path.Combine(root, "Export"), n + "*.xml").Select(a => (string)XElement.Load(a).Element("JobID")).Single()));
        }

        [Fact]
        public void Every_answer_of_a_request_gets_its_own_file_in_export_folder()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(AgentJobTests.FarmXml));
            Product.IsEvalPeriodExpired = false;
            string root = new ProductDetails().Path;
            string name = "webapp-" + System.Guid.NewGuid().ToString("N") + ".xml";
            File.WriteAllText(Path.Combine(root, "Trigger", name), "<AgentMessage><Job Name='Get-WebApplication' SiteURL='http://intranet' />" +
                "<JobId>9</JobId><User>1</User><Scope>Full</Scope><Settings>Full</Settings><JobType>FullInventory</JobType></AgentMessage>");

            // The walk's last answer is its Completed record.
            string[] answers = new string[0];
            for (int i = 0; i < 300 && !answers.Any(a => a.Contains("<Scope>Completed</Scope>")); i++)
            {
                Thread.Sleep(100);
                answers = Directory.GetFiles(Path.Combine(root, "Export"), name + "*.xml").Select(File.ReadAllText).ToArray();
            }
            // Items of the library and of the User Information List (its users).
            Assert.Equal(new[] { "Completed", "List", "List", "List", "ListItem", "ListItem", "SiteCollection", "Web", "Web", "WebApplication" },
                answers.Select(a => (string)XElement.Parse(a).Element("Scope")).OrderBy(s => s));
        }
    }
}
