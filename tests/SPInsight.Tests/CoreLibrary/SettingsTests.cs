using System.IO;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    [Collection("Core library data folder")]
    public class SettingsTests
    {
        private readonly DataFolderFixture folder;

        public SettingsTests(DataFolderFixture folder)
        {
            this.folder = folder;
        }

        [Fact]
        public void SettingsSavedUnderTheDataFolderAreReadBack()
        {
            Assert.StartsWith(folder.Root, TaskManagerBase.SettingsFolderPath);

            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
            ConfigurationSettings configuration = new ConfigurationSettings();
            configuration.SourceSQL.ServerName = "127.0.0.1,14330";
            configuration.SourceSQL.DatabaseName = "SPInsight";
            Assert.True(configuration.Save());

            IISSettings iis = new IISSettings();
            iis.IISLogList.Add(new IISSettings.IISSettingsClass { FrontEndServer = "WFE1", IISPath = "/logs/wfe1", AgentName = "agent" });
            Assert.True(iis.Save());

            DirectorySettings directory = new DirectorySettings();
            directory.ADSettingsInfoList.Add(new DirectorySettings.DirectorySettingsClass { directoryServer = "dc1", userName = "CORP\\admin" });
            Assert.True(directory.Save());

            ExportSettings export = new ExportSettings();
            export.exportSettings.EmailServer = "mail.local";
            Assert.True(export.Save());

            TaskSettings task = TaskSettings.CreateInstance("", "T101");
            task.TaskName = "Inventory1";
            task.Description = "weekly inventory";
            Assert.True(task.Save());

            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
            Assert.Equal("SPInsight", ConfigurationSettings.CreateInstance(false).SourceSQL.DatabaseName);
            Assert.Equal("/logs/wfe1", IISSettings.CreateInstance(false).IISLogList[0].IISPath);
            Assert.Equal("dc1", DirectorySettings.CreateInstance(false).ADSettingsInfoList[0].directoryServer);
            Assert.Equal("mail.local", ExportSettings.CreateInstance(false).exportSettings.EmailServer);
            Assert.True(TaskManagerBase.IsTaskExists("Inventory1"));
            Assert.Equal("weekly inventory", TaskSettings.CreateInstance("Inventory1", "T101").Description);
        }

        [Fact]
        public void ConnectionStringFollowsTheSavedAuthenticationMode()
        {
            ConfigurationSettings._filePath = TaskManagerBase.ConfigFolderPath;
            ConfigurationSettings configuration = new ConfigurationSettings();
            configuration.SourceSQL.ServerName = "127.0.0.1,14330";
            configuration.SourceSQL.DatabaseName = "SPInsight";
            configuration.SourceSQL.AuthenticationMode = "Windows Authentication";
            Assert.True(configuration.Save());

            string windows = new DBConnectionString().GetConnectionString();
            Assert.Contains("Integrated Security=True", windows);
            Assert.Contains("Initial Catalog=SPInsight", windows);

            Assert.True(ProfileManagerBase.AddProfile("sqluser", "s3cret!"));
            configuration.SourceSQL.AuthenticationMode = "SQL Server Authentication";
            configuration.SourceSQL.Username = "sqluser";
            Assert.True(configuration.Save());

            string sql = new DBConnectionString().GetConnectionString();
            Assert.Contains("User ID=sqluser", sql);
            Assert.Contains("Password=s3cret!", sql);
            Assert.DoesNotContain("Integrated Security=True", sql);
        }
    }
}
