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

namespace SPInsight.Tests.Part005
{
    /// <summary>
    /// The service's folder watcher: a request dropped into the trigger folder is answered by an
    /// XML file in the export folder, and the request is moved to the completed folder.
    /// </summary>
    [Collection("Part005 farm")]
    public class TriggerFolderTests
    {
        [Fact]
        public void Request_in_trigger_folder_is_answered_in_export_folder()
        {
            SPFarm.Local = FarmLoader.Load(XDocument.Parse(AgentJobTests.FarmXml));
            Product.IsEvalPeriodExpired = false;
            string root = new ProductDetails().Path;
            string name = "farm-" + System.Guid.NewGuid().ToString("N") + ".xml";

            ReportRequestManager service = new ReportRequestManager();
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
    }
}
