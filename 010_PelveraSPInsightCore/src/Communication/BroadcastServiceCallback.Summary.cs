namespace Pelvera.SPInsight.Core.Communication
{
    using System;
    using System.ServiceModel;

    /// <summary>
    /// Receives the callbacks sent out by the broadcast service
    /// </summary>
    public partial class BroadcastServiceCallback : IBroadcastServiceCallback, IDisposable
    {
    }
}
