using System.Collections;
using System.Configuration.Install;
using ProductInstaller;
using Xunit;

namespace SPInsight.Tests.ProductInstallerLibrary
{
    public class Installer1Tests
    {
        [Fact]
        public void InstallStoresTargetAndAppDataInSavedState()
        {
            var installer = new Installer1();
            installer.Context = new InstallContext();
            installer.Context.Parameters["target"] = "C:\\Program Files\\App";
            installer.Context.Parameters["appdata"] = "C:\\ProgramData\\App";
            var state = new Hashtable();
            installer.Install(state);
            Assert.Equal("C:\\Program Files\\App", state["ProgramFiles"]);
            Assert.Equal("C:\\ProgramData\\App", state["ProgramData"]);
        }
    }
}
