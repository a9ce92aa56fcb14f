extern alias agent;
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.Threading;
using System.Xml.Linq;
using agent::BririVan;
using Pelvera.SPInsight.Core.Communication;
using Microsoft.SharePoint.Administration;
using Xunit;

namespace SPInsight.Tests.AgentService
{
    /// <summary>
    /// The agent's WCF endpoint, opened as the service opens it, answering a client on a loopback port.
    /// </summary>
    [Collection("Agent service farm")]
    public class BroadcastServiceTests
    {
        [Fact]
        public void Agent_answers_availability_and_details_over_net_tcp()
        {
            SPFarm farm = FarmLoader.Load(XDocument.Parse(AgentJobTests.FarmXml));
            SPFarm.Local = farm;
            Uri address = new Uri("net.tcp://localhost:18733/BroadcastService/");
            ServiceHost host = new ServiceHost(typeof(BroadcastService), address);
            // Opened on a thread of its own, as the VB tests' RunnerRun does: Mono's host leaves a transaction scope
            // open on the thread that opens it, which later database work on this thread would meet.
            Thread opener = new Thread(host.Open);
            opener.Start();
            opener.Join();
            try
            {
                // The desktop's client, whose binding flows no transaction.
                IBroadcastService agentProxy = new Binding().CreateProxy("localhost", 18733);

                Assert.True(agentProxy.IsAgentAvailable());
                Dictionary<string, string> details = agentProxy.GetAgentDetails();
                Assert.Equal(farm.Id.ToString(), details["Farm Id"]);
                Assert.Equal("http://sp01:2013", details["Central Admin Url"].TrimEnd('/'));
                // The licence stand-in refuses, and the agent reports it so.
                Assert.Equal("Expired", details["Eval Type"]);
            }
            finally
            {
                host.Abort();
            }
        }
    }
}
