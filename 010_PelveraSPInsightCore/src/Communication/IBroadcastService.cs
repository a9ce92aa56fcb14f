namespace Pelvera.SPInsight.Core.Communication
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.ServiceModel;

    /// <summary>
    /// Types of client messages exchanged between SPInsight and DockitSP Agent.
    /// </summary>
    public enum ClientMessageType
    {
        /// <summary>
        /// To Provision Agent In SPInsight.
        /// </summary>
        ProvisionAgent = 0,

        /// <summary>
        /// Sends out heartbeat
        /// </summary>
        Heartbeat = 1
    }

    /// <summary>
    /// Interface for IBroadcastService
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IBroadcastServiceCallback))]
    public interface IBroadcastService : IDisposable
    {
        #region Operation Contracts

        /// <summary>
        ///(2-way) Processes message sent out by a client
        /// </summary>
        /// <param name="data">data</param>
        [OperationContract]
        void ProcessMessage(Stream data);

        /// <summary>
        /// Checks for Agent Availability
        /// </summary>
        /// <returns>Operation result</returns>
        [OperationContract]
        bool IsAgentAvailable();

        /// <summary>
        /// Gets the Agent Details like Version Info and License Details
        /// </summary>
        /// <returns>Dictionary Items the Agent Details</returns>
        [OperationContract]
        Dictionary<string, string> GetAgentDetails();
        #endregion        
    }     
}
