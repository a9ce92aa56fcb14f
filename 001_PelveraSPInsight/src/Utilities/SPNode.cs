using System;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// A SharePoint server as the agent list shows it.
    /// </summary>
    public class SPNode
    {
        /// <summary>The image of the machine: this computer or a remote server.</summary>
        public string GetMachineImage(string machineName)
        {
            return string.Equals(machineName, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
                ? "/DockitSPMgr;component/Images/LocalMachine.png"
                : "/DockitSPMgr;component/Images/Server.png";
        }
    }
}
