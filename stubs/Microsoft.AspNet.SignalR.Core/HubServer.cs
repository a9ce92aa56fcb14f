// Stands in for the SignalR 2 server transport and the OWIN HttpListener host: it speaks the
// part of the SignalR 2 protocol that the .NET client uses (negotiate, connect/reconnect over
// server-sent events or long polling, start, send, poll, abort, ping) and calls the hubs.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Microsoft.AspNet.SignalR.Hubs;
using Microsoft.Owin.Cors;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Owin;

namespace Microsoft.AspNet.SignalR.Hosting
{
    /// <summary>Collects what the startup class maps, then serves it.</summary>
    public partial class AppBuilder : IAppBuilder
    {
        private readonly List<object> middleware = new List<object>();

        public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

        public IAppBuilder Use(object middleware, params object[] args)
        {
            this.middleware.Add(middleware);
            return this;
        }

        internal IDisposable Serve(string url)
        {
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(url.EndsWith("/") ? url : url + "/");
            listener.Start();
            Host host = new Host(listener, middleware.OfType<HubServer>().ToList(), middleware.OfType<CorsOptions>().Any(o => o.AllowAnyOrigin));
            host.Run();
            return host;
        }

        private sealed class Host : IDisposable
        {
            private readonly HttpListener listener;
            private readonly List<HubServer> servers;
            private readonly bool allowAnyOrigin;

            public Host(HttpListener listener, List<HubServer> servers, bool allowAnyOrigin)
            {
                this.listener = listener;
                this.servers = servers;
                this.allowAnyOrigin = allowAnyOrigin;
            }

            public void Run()
            {
                Task.Run(async () =>
                {
                    while (listener.IsListening)
                    {
                        HttpListenerContext context;
                        try
                        {
                            context = await listener.GetContextAsync().ConfigureAwait(false);
                        }
                        catch (Exception)
                        {
                            break;
                        }
                        Task.Run(() => Handle(context));
                    }
                });
            }

            private async Task Handle(HttpListenerContext context)
            {
                try
                {
                    if (allowAnyOrigin)
                    {
                        string origin = context.Request.Headers["Origin"];
                        context.Response.AddHeader("Access-Control-Allow-Origin", string.IsNullOrEmpty(origin) ? "*" : origin);
                        context.Response.AddHeader("Access-Control-Allow-Credentials", "true");
                        if (context.Request.HttpMethod == "OPTIONS")
                        {
                            context.Response.Close();
                            return;
                        }
                    }
                    string path = context.Request.Url.AbsolutePath;
                    HubServer server = servers.FirstOrDefault(s => path.StartsWith(s.Path, StringComparison.OrdinalIgnoreCase));
                    if (server == null)
                    {
                        context.Response.StatusCode = 404;
                        context.Response.Close();
                        return;
                    }
                    await server.Handle(context, path.Substring(server.Path.Length)).ConfigureAwait(false);
                }
                catch (Exception)
                {
                    try
                    {
                        context.Response.StatusCode = 500;
                        context.Response.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            public void Dispose()
            {
                foreach (HubServer server in servers)
                {
                    server.Stop();
                }
                try
                {
                    listener.Stop();
                    listener.Close();
                }
                catch (ObjectDisposedException)
                {
                }
            }
        }
    }

    /// <summary>The hubs of the loaded assemblies and their client connections.</summary>
    public partial class HubServer
    {
        private static readonly TimeSpan KeepAlive = TimeSpan.FromSeconds(10);
        private static readonly TimeSpan PollTimeout = TimeSpan.FromSeconds(20);

        private readonly ConcurrentDictionary<string, Connection> connections = new ConcurrentDictionary<string, Connection>();
        private Dictionary<string, Type> hubs;
        private volatile bool stopped;

        public HubServer(string path)
        {
            Path = path.TrimEnd('/');
        }

        public string Path { get; private set; }

        private sealed class Connection
        {
            public string Id;
            public List<string> Hubs = new List<string>();
            public readonly object Sync = new object();
            public readonly List<JToken> Pending = new List<JToken>();
            public readonly SemaphoreSlim Signal = new SemaphoreSlim(0);
            public long Cursor;
        }

        internal void Stop()
        {
            stopped = true;
            foreach (Connection connection in connections.Values)
            {
                connection.Signal.Release();
            }
        }

        private Dictionary<string, Type> Hubs
        {
            get
            {
                if (hubs == null)
                {
                    Dictionary<string, Type> found = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
                    foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        foreach (Type type in Microsoft.Owin.Hosting.WebApp.SafeTypes(assembly))
                        {
                            if (typeof(Hub).IsAssignableFrom(type) && !type.IsAbstract)
                            {
                                HubNameAttribute name = (HubNameAttribute)Attribute.GetCustomAttribute(type, typeof(HubNameAttribute));
                                found[name != null ? name.HubName : type.Name] = type;
                            }
                        }
                    }
                    hubs = found;
                }
                return hubs;
            }
        }

        internal async Task Handle(HttpListenerContext context, string action)
        {
            HttpListenerRequest request = context.Request;
            string token = request.QueryString["connectionToken"];
            Connection connection = null;
            if (token != null)
            {
                connections.TryGetValue(token, out connection);
            }

            switch (action.TrimEnd('/').ToLowerInvariant())
            {
                case "/negotiate":
                    string id = Guid.NewGuid().ToString();
                    WriteJson(context, new JObject
                    {
                        ["Url"] = Path,
                        ["ConnectionToken"] = id,
                        ["ConnectionId"] = id,
                        ["KeepAliveTimeout"] = 20.0,
                        ["DisconnectTimeout"] = 30.0,
                        ["ConnectionTimeout"] = 110.0,
                        ["TryWebSockets"] = false,
                        ["ProtocolVersion"] = request.QueryString["clientProtocol"] ?? "1.5",
                        ["TransportConnectTimeout"] = 5.0,
                        ["LongPollDelay"] = 0.0
                    });
                    return;
                case "/connect":
                case "/reconnect":
                    bool reconnect = action.StartsWith("/reconnect", StringComparison.OrdinalIgnoreCase);
                    if (token == null)
                    {
                        context.Response.StatusCode = 400;
                        context.Response.Close();
                        return;
                    }
                    connection = connections.GetOrAdd(token, key => new Connection { Id = key, Hubs = HubNamesOf(request.QueryString["connectionData"]) });
                    foreach (string hubName in connection.Hubs)
                    {
                        await CallHub(hubName, connection.Id, hub => reconnect ? hub.OnReconnected() : hub.OnConnected()).ConfigureAwait(false);
                    }
                    if (string.Equals(request.QueryString["transport"], "serverSentEvents", StringComparison.OrdinalIgnoreCase))
                    {
                        await ServeEvents(context, connection, !reconnect).ConfigureAwait(false);
                    }
                    else
                    {
                        WriteJson(context, TakeMessages(connection, !reconnect));
                    }
                    return;
                case "/poll":
                    if (connection == null)
                    {
                        WriteJson(context, new JObject { ["D"] = 1 });
                        return;
                    }
                    await connection.Signal.WaitAsync(PollTimeout).ConfigureAwait(false);
                    WriteJson(context, TakeMessages(connection, false));
                    return;
                case "/start":
                    WriteJson(context, new JObject { ["Response"] = "started" });
                    return;
                case "/ping":
                    WriteJson(context, new JObject { ["Response"] = "pong" });
                    return;
                case "/send":
                    string body;
                    using (StreamReader reader = new StreamReader(request.InputStream, request.ContentEncoding ?? Encoding.UTF8))
                    {
                        body = reader.ReadToEnd();
                    }
                    string data = HttpUtility.ParseQueryString(body)["data"];
                    WriteJson(context, await Invoke(JObject.Parse(data), token).ConfigureAwait(false));
                    return;
                case "/abort":
                    if (token != null && connections.TryRemove(token, out connection))
                    {
                        connection.Signal.Release();
                        foreach (string hubName in connection.Hubs)
                        {
                            await CallHub(hubName, connection.Id, hub => hub.OnDisconnected(true)).ConfigureAwait(false);
                        }
                    }
                    WriteJson(context, new JObject());
                    return;
                default:
                    context.Response.StatusCode = 404;
                    context.Response.Close();
                    return;
            }
        }

        private static List<string> HubNamesOf(string connectionData)
        {
            List<string> names = new List<string>();
            if (!string.IsNullOrEmpty(connectionData))
            {
                foreach (JToken entry in JArray.Parse(connectionData))
                {
                    names.Add((string)entry["name"] ?? (string)entry["Name"]);
                }
            }
            return names;
        }

        private async Task ServeEvents(HttpListenerContext context, Connection connection, bool initialize)
        {
            HttpListenerResponse response = context.Response;
            response.ContentType = "text/event-stream";
            response.SendChunked = true;
            Stream output = response.OutputStream;
            try
            {
                await WriteEvent(output, "initialized").ConfigureAwait(false);
                await WriteEvent(output, TakeMessages(connection, initialize).ToString(Formatting.None)).ConfigureAwait(false);
                while (!stopped && connections.ContainsKey(connection.Id))
                {
                    bool signalled = await connection.Signal.WaitAsync(KeepAlive).ConfigureAwait(false);
                    await WriteEvent(output, signalled ? TakeMessages(connection, false).ToString(Formatting.None) : "{}").ConfigureAwait(false);
                }
            }
            catch (Exception)
            {
                // The client went away: it reconnects or aborts.
            }
            finally
            {
                try
                {
                    response.Close();
                }
                catch (Exception)
                {
                }
            }
        }

        private static async Task WriteEvent(Stream output, string data)
        {
            byte[] bytes = Encoding.UTF8.GetBytes("data: " + data + "\n\n");
            await output.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(false);
            await output.FlushAsync().ConfigureAwait(false);
        }

        private static JObject TakeMessages(Connection connection, bool initialize)
        {
            JArray messages = new JArray();
            lock (connection.Sync)
            {
                foreach (JToken message in connection.Pending)
                {
                    messages.Add(message);
                }
                connection.Pending.Clear();
                connection.Cursor++;
            }
            JObject response = new JObject { ["C"] = connection.Cursor.ToString(), ["M"] = messages };
            if (initialize)
            {
                response["S"] = 1;
            }
            return response;
        }

        internal Task SendToClients(string hubName, string method, object[] args, Func<string, bool> select)
        {
            JObject message = new JObject { ["H"] = hubName, ["M"] = method, ["A"] = JArray.FromObject(args ?? new object[0]) };
            foreach (Connection connection in connections.Values)
            {
                if (select(connection.Id))
                {
                    lock (connection.Sync)
                    {
                        connection.Pending.Add(message);
                    }
                    connection.Signal.Release();
                }
            }
            return Task.FromResult(0);
        }

        private Hub CreateHub(string hubName, string connectionId)
        {
            Type type;
            if (hubName == null || !Hubs.TryGetValue(hubName, out type))
            {
                return null;
            }
            Hub hub = (Hub)Activator.CreateInstance(type);
            hub.Context = new HubCallerContext(connectionId);
            hub.Clients = new HubConnectionContext(this, hubName, connectionId);
            return hub;
        }

        private async Task CallHub(string hubName, string connectionId, Func<Hub, Task> call)
        {
            try
            {
                using (Hub hub = CreateHub(hubName, connectionId))
                {
                    if (hub != null)
                    {
                        await call(hub).ConfigureAwait(false);
                    }
                }
            }
            catch (Exception)
            {
                // A failing connect/disconnect handler does not stop the connection.
            }
        }

        /// <summary>Runs one hub method call {"H","M","A","I"} and gives the answer {"I","R"} or {"I","E"}.</summary>
        private async Task<JObject> Invoke(JObject call, string connectionId)
        {
            JObject answer = new JObject { ["I"] = call["I"] };
            string hubName = (string)call["H"];
            string methodName = (string)call["M"];
            JArray arguments = call["A"] as JArray ?? new JArray();
            try
            {
                Type type;
                if (!Hubs.TryGetValue(hubName ?? string.Empty, out type))
                {
                    throw new InvalidOperationException("'" + hubName + "' Hub could not be resolved.");
                }
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.Instance)
                    .Where(m => string.Equals(m.Name, methodName, StringComparison.OrdinalIgnoreCase) && m.GetParameters().Length == arguments.Count && m.DeclaringType != typeof(Hub) && m.DeclaringType != typeof(object)))
                {
                    object[] values;
                    if (!TryBind(method, arguments, out values))
                    {
                        continue;
                    }
                    using (Hub hub = CreateHub(hubName, connectionId))
                    {
                        object result = method.Invoke(hub, values);
                        Task task = result as Task;
                        if (task != null)
                        {
                            await task.ConfigureAwait(false);
                            PropertyInfo resultProperty = task.GetType().GetProperty("Result");
                            result = method.ReturnType.IsGenericType ? resultProperty.GetValue(task, null) : null;
                        }
                        if (method.ReturnType != typeof(void) && method.ReturnType != typeof(Task))
                        {
                            answer["R"] = result == null ? JValue.CreateNull() : JToken.FromObject(result);
                        }
                    }
                    return answer;
                }
                throw new InvalidOperationException("'" + methodName + "' method could not be resolved on hub '" + hubName + "'.");
            }
            catch (Exception ex)
            {
                Exception inner = ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
                answer["E"] = inner.Message;
                return answer;
            }
        }

        private static bool TryBind(MethodInfo method, JArray arguments, out object[] values)
        {
            ParameterInfo[] parameters = method.GetParameters();
            values = new object[parameters.Length];
            try
            {
                for (int i = 0; i < parameters.Length; i++)
                {
                    values[i] = arguments[i].Type == JTokenType.Null ? null : arguments[i].ToObject(parameters[i].ParameterType);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        private static void WriteJson(HttpListenerContext context, JObject value)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(value.ToString(Formatting.None));
            context.Response.ContentType = "application/json; charset=UTF-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }
    }
}
