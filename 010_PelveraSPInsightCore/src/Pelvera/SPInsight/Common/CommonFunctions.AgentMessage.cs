using System.IO;
using System.Text;
using Pelvera.SPInsight.Core.Communication;

namespace Pelvera.SPInsight.Common
{
    public partial class CommonFunctions
    {
        /// <summary>
        /// Sends a message to the agent on the given server and port through its
        /// BroadcastService; the IIS settings pages send it to have the agent detect its IIS
        /// settings.
        /// </summary>
        public void SendMessage(string agentName, string port, string message)
        {
            Stream messageBody = new MemoryStream(Encoding.UTF8.GetBytes(message ?? string.Empty));
            new Binding().CreateProxy(agentName, port).ProcessMessage(messageBody);
        }
    }
}
