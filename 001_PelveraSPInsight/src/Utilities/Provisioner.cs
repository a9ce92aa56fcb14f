using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Provisioning of the farms of an on-premises agent.
    /// </summary>
    public class Provisioner : ManagedObject
    {
        /// <summary>
        /// Collects the farms provisioned for the agent on the named server (the ProvisionAgents
        /// rows of that server): the result is a Dictionary of ContextInfo (farm name in Url, agent
        /// row in AgentID, server in MachineName) to whether the agent answers now. A server with no
        /// provisioned farm fails the operation.
        /// </summary>
        public ManagedObjectOperation ProvisionOnPremises(string agentName)
        {
            return Operation.Run(() =>
            {
                Dictionary<ContextInfo, bool> farms = new Dictionary<ContextInfo, bool>();
                using (SharePointContext context = new SharePointContext(new DBConnectionString().GetConnectionString()))
                {
                    foreach (ProvisionAgent agent in context.ProvisionAgents.Where(m => m.ServerName == agentName).ToList())
                    {
                        ContextInfo farm = new ContextInfo();
                        farm.Url = agent.Farm != null ? agent.Farm.Name : agent.ServerName;
                        farm.AgentID = agent.Id;
                        farm.MachineName = agent.ServerName;
                        farm.portNumber = agent.Port;
                        farm.Username = Environment.UserDomainName + "\\" + Environment.UserName;
                        farm.Password = "";
                        bool isAvailable = false;
                        try
                        {
                            using (Binding binding = new Binding())
                            {
                                isAvailable = binding.CreateProxy(agent.ServerName, agent.Port).IsAgentAvailable();
                            }
                        }
                        catch (Exception)
                        {
                            isAvailable = false;
                        }
                        farms.Add(farm, isAvailable);
                    }
                }
                if (farms.Count == 0)
                {
                    throw new InvalidOperationException("No farm is provisioned for the agent on '" + agentName + "'.");
                }
                return farms;
            });
        }
    }
}
