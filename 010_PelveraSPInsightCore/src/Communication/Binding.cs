namespace Pelvera.SPInsight.Core.Communication
{
    using System;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.Xml;

    /// <summary>
    /// Opens the duplex channel to an agent's BroadcastService, hosted at
    /// net.tcp://server:port/BroadcastService/ with the default net.tcp binding; the agent's
    /// notifications come back to a BroadcastServiceCallback. They carry whole site collections,
    /// so the client takes messages and strings of any size; the binding flows no transaction,
    /// so opening it (Mono's transaction-flow factory opens a TransactionScope it never ends)
    /// leaves none on the caller's thread.
    /// </summary>
    public partial class Binding : IDisposable
    {
        private DuplexChannelFactory<IBroadcastService> factory;
        private IBroadcastService proxy;

        public IBroadcastService CreateProxy(string serverName, string port)
        {
            Close();
            EndpointAddress address = new EndpointAddress(string.Format("net.tcp://{0}:{1}/BroadcastService/", serverName, port));
            NetTcpBinding tcp = new NetTcpBinding { MaxReceivedMessageSize = int.MaxValue, MaxBufferSize = int.MaxValue, ReaderQuotas = XmlDictionaryReaderQuotas.Max };
            CustomBinding binding = new CustomBinding(tcp);
            binding.Elements.Remove<TransactionFlowBindingElement>();
            factory = new DuplexChannelFactory<IBroadcastService>(new InstanceContext(new BroadcastServiceCallback()), binding, address);
            proxy = factory.CreateChannel();
            return proxy;
        }

        /// <summary>The proxy CreateProxy opened last (null once closed).</summary>
        public IBroadcastService Proxy
        {
            get { return proxy; }
        }

        public IBroadcastService CreateProxy(string serverName, int port)
        {
            return CreateProxy(serverName, port.ToString());
        }

        private void Close()
        {
            ICommunicationObject channel = proxy as ICommunicationObject;
            try
            {
                if (channel != null && channel.State == CommunicationState.Opened)
                {
                    channel.Close();
                }
                if (factory != null && factory.State == CommunicationState.Opened)
                {
                    factory.Close();
                }
            }
            catch (Exception)
            {
                if (channel != null)
                {
                    channel.Abort();
                }
                if (factory != null)
                {
                    factory.Abort();
                }
            }
            proxy = null;
            factory = null;
        }

        public void Dispose()
        {
            Close();
        }
    }
}
