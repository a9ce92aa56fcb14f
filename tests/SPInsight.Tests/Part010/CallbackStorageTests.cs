using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.XPath;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Xunit;

namespace SPInsight.Tests.Part010
{
    /// <summary>Needs the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1,14330, as .ci/run starts it.</summary>
    [Collection("Part010 data folder")]
    public class CallbackStorageTests
    {
        [Fact]
        public void FarmAndCompletedMessagesAreSavedByTheCallback()
        {
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
            ConfigurationSettings configuration = new ConfigurationSettings();
            configuration.SourceSQL.ServerName = "127.0.0.1,14330";
            configuration.SourceSQL.DatabaseName = "SPInsight010_" + Guid.NewGuid().ToString("N").Substring(0, 8);
            configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication";
            configuration.SourceSQL.Username = "sa";
            Assert.True(ProfileManagerBase.AddProfile("sa", "StandIn#1"));
            Assert.True(configuration.Save());
            string connectionString = new DBConnectionString().GetConnectionString();

            int jobId;
            using (SharePointContext context = new SharePointContext(connectionString))
            {
                Job job = new Job { JobName = "Farm Inventory", JobType = "T101", JobStatus = "Currently running..", TaskName = "", JobStarted = DateTime.Now };
                context.Jobs.Add(job);
                context.SaveChanges();
                jobId = job.uniqueId;
            }

            BroadcastServiceCallback callback = new BroadcastServiceCallback();
            string farm = "<Data><Scope>Farm</Scope><Farm><JobId>" + jobId + "</JobId><Id>6f1d2b6e-3c1a-4c9e-9a53-0c7f2a9c1d11</Id><Name>SharePoint_Config</Name>" +
                "<CanRenameOnRestore>False</CanRenameOnRestore><CanUpgrade>True</CanUpgrade><DisplayName>SharePoint_Config</DisplayName><DiskSizeRequired>0</DiskSizeRequired>" +
                "<DaysBeforePasswordExpirationToSendEmail>5</DaysBeforePasswordExpirationToSendEmail><IsBackwardsCompatible>True</IsBackwardsCompatible>" +
                "<PersistedFileChunkSize>4194304</PersistedFileChunkSize><Status>Online</Status><TypeName>SPFarm</TypeName><Version>15.0.4569.1000</Version></Farm></Data>";
            callback.RunTask("Farm", jobId, new XPathDocument(new StringReader(farm)), new MemoryStream(Encoding.UTF8.GetBytes(farm))).Wait();
            string completed = "<Data><Scope>Completed</Scope><JobId>" + jobId + "</JobId><ReportName>Farm Inventory</ReportName></Data>";
            callback.RunTask("Completed", jobId, new XPathDocument(new StringReader(completed)), new MemoryStream(Encoding.UTF8.GetBytes(completed))).Wait();

            using (SharePointContext context = new SharePointContext(connectionString))
            {
                Assert.Equal("SharePoint_Config", context.Farms.Single(f => f.JobId == jobId).Name);
                Job job = context.Jobs.Single(j => j.uniqueId == jobId);
                Assert.Equal("Completed", job.JobStatus);
                Assert.NotNull(job.JobEnded);
            }
        }
    }
}
