// Stands in for the hub API of the ASP.NET SignalR 2 server: Microsoft.AspNet.SignalR.Hub,
// its caller context and client proxies, HubNameAttribute and MapSignalR.
using System;
using System.Dynamic;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Hosting;

namespace Microsoft.AspNet.SignalR.Hubs
{
    /// <summary>The name clients use for a hub (the class name when absent).</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public sealed partial class HubNameAttribute : Attribute
    {
        public HubNameAttribute(string hubName)
        {
            HubName = hubName;
        }

        public string HubName { get; private set; }
    }

    /// <summary>The connections a hub can call: the caller, all, or one by id.</summary>
    public partial class HubConnectionContext
    {
        private readonly HubServer server;
        private readonly string hubName;
        private readonly string callerId;

        internal HubConnectionContext(HubServer server, string hubName, string callerId)
        {
            this.server = server;
            this.hubName = hubName;
            this.callerId = callerId;
        }

        public dynamic Caller
        {
            get { return new ClientProxy(server, hubName, id => id == callerId); }
        }

        public dynamic All
        {
            get { return new ClientProxy(server, hubName, id => true); }
        }

        public dynamic Others
        {
            get { return new ClientProxy(server, hubName, id => id != callerId); }
        }

        public dynamic Client(string connectionId)
        {
            return new ClientProxy(server, hubName, id => id == connectionId);
        }
    }

    /// <summary>Calling a method on it sends that call to the chosen connections.</summary>
    public partial class ClientProxy : DynamicObject
    {
        private readonly HubServer server;
        private readonly string hubName;
        private readonly Func<string, bool> select;

        internal ClientProxy(HubServer server, string hubName, Func<string, bool> select)
        {
            this.server = server;
            this.hubName = hubName;
            this.select = select;
        }

        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            result = server.SendToClients(hubName, binder.Name, args, select);
            return true;
        }
    }
}

namespace Microsoft.AspNet.SignalR
{
    using Microsoft.AspNet.SignalR.Hubs;

    /// <summary>Who is calling a hub method.</summary>
    public partial class HubCallerContext
    {
        public HubCallerContext(string connectionId)
        {
            ConnectionId = connectionId;
        }

        public string ConnectionId { get; private set; }
    }

    /// <summary>Base of the program's hubs: a new instance serves each call.</summary>
    public abstract partial class Hub : IDisposable
    {
        public HubConnectionContext Clients { get; set; }

        public HubCallerContext Context { get; set; }

        public virtual Task OnConnected()
        {
            return Task.FromResult(0);
        }

        public virtual Task OnReconnected()
        {
            return Task.FromResult(0);
        }

        public virtual Task OnDisconnected(bool stopCalled)
        {
            return Task.FromResult(0);
        }

        public void Dispose()
        {
            Dispose(true);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }

    /// <summary>Settings for MapSignalR.</summary>
    public partial class HubConfiguration
    {
        public bool EnableDetailedErrors { get; set; }

        public bool EnableJavaScriptProxies { get; set; } = true;
    }
}

namespace Owin
{
    using Microsoft.AspNet.SignalR;

    public static partial class OwinExtensions
    {
        /// <summary>Serves every hub class of the loaded assemblies at /signalr.</summary>
        public static IAppBuilder MapSignalR(this IAppBuilder builder)
        {
            return builder.MapSignalR("/signalr", new HubConfiguration());
        }

        public static IAppBuilder MapSignalR(this IAppBuilder builder, HubConfiguration configuration)
        {
            return builder.MapSignalR("/signalr", configuration);
        }

        public static IAppBuilder MapSignalR(this IAppBuilder builder, string path, HubConfiguration configuration)
        {
            return builder.Use(new HubServer(path));
        }
    }
}
