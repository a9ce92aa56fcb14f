using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.EntityFramework.Models;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// The machines and agents of the agent list: the machine files under
    /// TaskManagerBase.MachineConfigFolderPath (one per machine, named after it) and the agents of the
    /// ProvisionAgents table, re-provisioned through the task runner's ProvisionManager.
    /// </summary>
    public static class ManageProcess
    {
        static string MachineFilePath(string machineName)
        {
            return TaskManagerBase.MachineConfigFolderPath + "\\" + machineName + ".xml";
        }

        /// <summary>
        /// Looks for a registered agent that answers; its server is the result. Null when none
        /// answers, so the caller sets up the local machine instead.
        /// </summary>
        public static Task<WMIOperationResult> CheckCloudAvailability()
        {
            return Task.Run(() =>
            {
                string connectionString = new DBConnectionString().GetConnectionString();
                if (string.IsNullOrEmpty(connectionString))
                {
                    return null;
                }
                using (SharePointContext context = new SharePointContext(connectionString))
                {
                    foreach (ProvisionAgent agent in context.ProvisionAgents.ToList())
                    {
                        try
                        {
                            using (Binding binding = new Binding())
                            {
                                if (binding.CreateProxy(agent.ServerName, agent.Port).IsAgentAvailable())
                                {
                                    return new WMIOperationResult { IsOperationSuccess = true, Result = agent.ServerName };
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageProcess", "CheckCloudAvailability", agent.ServerName, ex.Message);
                        }
                    }
                }
                return (WMIOperationResult)null;
            });
        }

        /// <summary>Removes the machine file of this computer.</summary>
        public static Task<WMIOperationResult> RemoveOnPremisesSource()
        {
            return Task.Run(() =>
            {
                WMIOperationResult result = new WMIOperationResult();
                try
                {
                    string path = MachineFilePath(Environment.MachineName);
                    if (File.Exists(path))
                    {
                        File.Delete(path);
                    }
                    result.IsOperationSuccess = true;
                }
                catch (Exception ex)
                {
                    result.IsOperationSuccess = false;
                    result.ExceptionMessageBody = ex.Message;
                }
                return result;
            });
        }

        /// <summary>Removes the agent of that Id from the ProvisionAgents table.</summary>
        public static void RemoveAgentFromList(int id)
        {
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                ProvisionAgent agent = context.ProvisionAgents.Find(id);
                if (agent != null)
                {
                    context.ProvisionAgents.Remove(agent);
                    context.SaveChanges();
                }
            }
        }

        /// <summary>The machine file of this computer; null when it has none.</summary>
        public static Machine GetMachineInfo()
        {
            return ModelXmlOperations.DeserializeMachineInfo(MachineFilePath(Environment.MachineName));
        }

        /// <summary>
        /// The machine with its NetBIOS name (upper case, at most 15 characters); null when the
        /// machine has no machine file.
        /// </summary>
        public static Machine GetNetBios(string machineName)
        {
            Machine machine = ModelXmlOperations.DeserializeMachineInfo(MachineFilePath(machineName));
            if (machine != null)
            {
                string name = machine.MachineName.ToUpperInvariant();
                machine.MachineName = name.Length > 15 ? name.Substring(0, 15) : name;
            }
            return machine;
        }

        /// <summary>
        /// 1 when SharePoint is known on the machine with this id (an agent of it is provisioned,
        /// or for this computer the SharePoint timer service runs), 0 when it is not, -1 when no
        /// machine file has this id.
        /// </summary>
        public static int CheckForSharepointServerExists(string machineId)
        {
            if (string.IsNullOrEmpty(machineId) || !Directory.Exists(TaskManagerBase.MachineConfigFolderPath))
            {
                return -1;
            }
            Machine machine = Directory.GetFiles(TaskManagerBase.MachineConfigFolderPath, "*.xml")
                .Select(ModelXmlOperations.DeserializeMachineInfo)
                .FirstOrDefault(m => m != null && m.MachineId == machineId);
            if (machine == null)
            {
                return -1;
            }
            if (string.Equals(machine.MachineName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) && Process.GetProcessesByName("owstimer").Length > 0)
            {
                return 1;
            }
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                return context.ProvisionAgents.Any(m => m.ServerName == machine.MachineName) ? 1 : 0;
            }
        }

        /// <summary>
        /// Sends Re-Provision to the agent of the machine, on the port it is registered with; the
        /// agent answers through the callback, which stores the farm again.
        /// </summary>
        public static void ReProvisionAgent(int id, string farmName, string machineName, string userName, string password, int farmType, bool savePassword)
        {
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                ProvisionAgent agent = context.ProvisionAgents.FirstOrDefault(m => m.Id == id) ?? context.ProvisionAgents.FirstOrDefault(m => m.ServerName == machineName);
                if (agent == null)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ManageProcess", "ReProvisionAgent", "No agent is registered for '" + machineName + "' (" + farmName + ").");
                    return;
                }
                new ProvisionManager().ReProvisionMessage(agent.ServerName, agent.Port, (SPFarmType)farmType);
            }
        }

        /// <summary>The farm type the farm's agent is registered with; OnPremises when unknown.</summary>
        public static SPFarmType GetSPFarmType(ContextInfo farm)
        {
            using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
            {
                ProvisionAgent agent = context.ProvisionAgents.FirstOrDefault(m => m.Id == farm.AgentID);
                SPFarmType farmType;
                if (agent != null && Enum.TryParse(agent.FarmType, out farmType))
                {
                    return farmType;
                }
                return SPFarmType.OnPremises;
            }
        }

        /// <summary>Writes a machine file for the farm's server when it has none.</summary>
        public static void UpdateMachineInformationToFarm(ContextInfo farm)
        {
            string path = MachineFilePath(farm.MachineName);
            if (!File.Exists(path))
            {
                ModelXmlOperations.SerializeMachineInfo(farm.MachineName, path);
            }
        }
    }
}
