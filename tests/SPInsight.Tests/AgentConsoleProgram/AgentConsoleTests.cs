extern alias agent;

using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using agent::BririVan.Models;
using SPInsightConsole;
using Xunit;

namespace SPInsight.Tests.AgentConsoleProgram
{
    /// <summary>The agent console's settings file. WinForms under Mono needs a display (xvfb-run).</summary>
    public class AgentConsoleTests
    {
        private static T Field<T>(object target, string name)
        {
            return (T)target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(target);
        }

        private static void Call(object target, string name, params object[] arguments)
        {
            target.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, arguments);
        }

        [Fact]
        public void PortAndAccountWrittenOnStartAreReadBackOnLoad()
        {
            // The console's own settings file, named as the console names it.
            string settingsFile = string.Format("{0}\\Pelvera\\{1}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dockit SharePoint Manager Service") + "\\" + "AgentSettings.xml";
            string before = File.Exists(settingsFile) ? File.ReadAllText(settingsFile) : null;
            try
            {
                using (AgentConsole console = new AgentConsole())
                {
                    Field<TextBox>(console, "portNumberTextBox").Text = "8799";
                    Call(console, "ChangePortServices", "contoso\\agentuser");
                }

                using (AgentConsole reloaded = new AgentConsole())
                {
                    Call(reloaded, "LoadPortDetails");

                    Assert.Equal("8799", Field<TextBox>(reloaded, "portNumberTextBox").Text);
                    Assert.Equal(Environment.MachineName, Field<TextBox>(reloaded, "serverNameTextBox").Text);
                }
                Assert.Equal("contoso\\agentuser", Pelvera.SPInsight.Core.XmlSerializationManager<AgentSettings>.Deserialize(settingsFile).UserName);
            }
            finally
            {
                if (before == null)
                {
                    File.Delete(settingsFile);
                }
                else
                {
                    File.WriteAllText(settingsFile, before);
                }
            }
        }
    }
}
