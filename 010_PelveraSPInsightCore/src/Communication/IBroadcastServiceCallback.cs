namespace Pelvera.SPInsight.Core.Communication
{
    using System;
    using System.IO;
    using System.ServiceModel;

    /// <summary>
    /// Interface for IBroadcastServiceCallback
    /// </summary>
    /// <remarks>
    /// This is the callback contract between SPI Agent and SPInsight client.
    /// Events and callbacks between client and SPInsight
    /// </remarks>
    [ServiceContract]
    public interface IBroadcastServiceCallback : IDisposable
    {
        #region Operation Contracts

        /// <summary>
        /// Processes message sent out by a client
        /// </summary>
        /// <param name="data">data</param>
        [OperationContract(IsOneWay = true)]
        void OnNotificationSend(Stream data);
        
        /// <summary>
        /// Processes Activity Log Xml
        /// </summary>
        /// <param name="data">data stream</param>
        [OperationContract(IsOneWay = true)]
        void OnActivityLog(Stream data);
        #endregion
    }
}
