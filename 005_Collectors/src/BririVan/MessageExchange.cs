using System.Collections.Generic;
using System.IO;
using System.ServiceModel;
using Microsoft.SharePoint;
using BririVan.Communication;

namespace BririVan
{
    /// <summary>
    /// This method is used to exchange the message from master to agent and vice versa
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IBroadcastServiceCallBack))]
    public interface IBroadcastService
    {
        /// <summary>
        /// This method is used to send the message from master to Agent
        /// </summary>
        /// <param name="data"> stream of object</param>
        [OperationContract]
        void ProcessMessage(Stream data);
        /// <summary>
        /// This method is used to send the Agent Details to Master
        /// </summary>
        [OperationContract]
        Dictionary<string, string> GetAgentDetails();
        /// <summary>
        /// This method is used to inform the Master that Agent is alive
        /// </summary>
        [OperationContract]
        bool IsAgentAvailable();
    }

    /// <summary>
    /// This method is used handle the operation from agent
    /// </summary>
    [ServiceContract]
    public interface IBroadcastServiceCallBack
    {
        /// <summary>
        /// This method is used to inform the Master that data is available
        /// </summary>
        /// <param name="data"> represent the data</param>
        [OperationContract(IsOneWay = true)]
        void OnNotificationSend(Stream data);
        /// <summary>
        /// This method is used to inform the master that agent crawl is over
        /// </summary>
        /// <param name="data"> represent the data</param>
        [OperationContract(IsOneWay = true)]
        void OnActivityLog(Stream data);
    }
}
