using System;
using System.IO;
using Pelvera.SPInsight.Core;
using Xunit;

namespace SPInsight.Tests.CoreLibrary
{
    /// <summary>
    /// Points the product's data folder (CommonUserDataPath, kept in SPInsightConfiguration.xml)
    /// at a fresh temporary folder for the tests of the core library, and puts the saved file back after.
    /// </summary>
    public sealed class DataFolderFixture : IDisposable
    {
        private readonly string configFile;
        private readonly string savedConfig;

        public DataFolderFixture()
        {
            Root = Path.Combine(Path.GetTempPath(), "spinsight010_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Root);
            configFile = Path.Combine(TaskManagerBase.CommonAppDataPath, "SPInsightConfiguration.xml");
            savedConfig = File.Exists(configFile) ? File.ReadAllText(configFile) : null;
            ConfigurationManager.ProductConfig = new Configuration { CommonUserDataPath = Root };
            ConfigurationManager.Serialize();
        }

        public string Root { get; private set; }

        public void Dispose()
        {
            if (savedConfig == null)
            {
                File.Delete(configFile);
            }
            else
            {
                File.WriteAllText(configFile, savedConfig);
            }
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    [CollectionDefinition("Core library data folder")]
    public class DataFolderCollection : ICollectionFixture<DataFolderFixture>
    {
    }
}
