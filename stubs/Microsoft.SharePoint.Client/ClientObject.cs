// Stand-in for SharePoint's client object model (Microsoft.SharePoint.Client.Runtime.dll):
// ClientObject and ClientObjectCollection<T>. Each object knows its REST address; its values are
// the OData properties that the last ExecuteQuery brought back. Reading a value that was never
// loaded throws PropertyOrFieldNotInitializedException, as the real library does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public abstract partial class ClientObject
    {
        private Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, ClientObject> children = new Dictionary<string, ClientObject>(StringComparer.OrdinalIgnoreCase);

        protected ClientObject(ClientRuntimeContext context, string resourceUri)
        {
            this.Context = context;
            this.ResourceUri = resourceUri;
        }

        public ClientRuntimeContext Context { get; private set; }

        /// <summary>The absolute REST address this object is read from.</summary>
        public string ResourceUri { get; internal set; }

        /// <summary>A JSON body: when set, the object is read with a POST of it (as GetItems).</summary>
        internal string PostBody { get; set; }

        internal IDictionary<string, object> Values { get { return this.values; } }

        internal virtual void Refresh(ClientRuntimeContext context, IList<string> expand)
        {
            if (string.IsNullOrEmpty(this.ResourceUri))
            {
                throw new InvalidOperationException("The object has no address on the server.");
            }
            string url = this.ResourceUri;
            expand = expand.Concat(this.DefaultExpand).Distinct().ToList();
            if (expand.Count > 0)
            {
                url += (url.Contains("?") ? "&" : "?") + "$expand=" + string.Join(",", expand);
            }
            this.Populate(context.Send(url, this.PostBody == null ? "GET" : "POST", this.PostBody));
        }

        /// <summary>Navigation properties this kind of object always reads along.</summary>
        internal virtual IEnumerable<string> DefaultExpand
        {
            get { return Enumerable.Empty<string>(); }
        }

        internal virtual void Populate(Dictionary<string, object> data)
        {
            object metadata;
            if (data.TryGetValue("__metadata", out metadata) && metadata is Dictionary<string, object>)
            {
                object uri;
                if (((Dictionary<string, object>)metadata).TryGetValue("uri", out uri) && uri is string && this.PostBody == null)
                {
                    this.ResourceUri = (string)uri;
                }
            }
            foreach (var pair in data)
            {
                if (pair.Key == "__metadata")
                {
                    continue;
                }
                var nested = pair.Value as Dictionary<string, object>;
                if (nested != null && nested.ContainsKey("__deferred"))
                {
                    continue;
                }
                this.values[pair.Key] = pair.Value;
                ClientObject child;
                if (nested != null && this.children.TryGetValue(pair.Key, out child))
                {
                    child.Populate(nested);
                }
            }
        }

        protected T GetValue<T>(string name)
        {
            object value;
            if (!this.values.TryGetValue(name, out value))
            {
                throw new PropertyOrFieldNotInitializedException(name);
            }
            return ConvertValue<T>(value);
        }

        internal static T ConvertValue<T>(object value)
        {
            if (value == null)
            {
                return default(T);
            }
            if (value is T)
            {
                return (T)value;
            }
            Type type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            if (type == typeof(Guid))
            {
                return (T)(object)new Guid(Convert.ToString(value, CultureInfo.InvariantCulture));
            }
            if (type == typeof(DateTime))
            {
                return (T)(object)DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            }
            if (type.IsEnum)
            {
                if (value is string)
                {
                    return (T)Enum.Parse(type, (string)value, true);
                }
                return (T)Enum.ToObject(type, Convert.ToInt64(value, CultureInfo.InvariantCulture));
            }
            if (value is Dictionary<string, object> && type != typeof(object))
            {
                // Verbose OData wraps some values, for example {"__metadata":..., "High": ..., "Low": ...}.
                return default(T);
            }
            return (T)Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        /// <summary>A navigation property: one child object per name, at this object's address plus the name.</summary>
        protected T GetChild<T>(string name, Func<string, T> create) where T : ClientObject
        {
            ClientObject child;
            if (!this.children.TryGetValue(name, out child))
            {
                child = create(this.ResourceUri + "/" + name);
                this.children[name] = child;
                object data;
                if (this.values.TryGetValue(name, out data) && data is Dictionary<string, object>)
                {
                    child.Populate((Dictionary<string, object>)data);
                }
            }
            return (T)child;
        }

    }

    public partial class ClientObjectCollection<T> : ClientObject, IEnumerable<T> where T : ClientObject
    {
        private readonly Func<ClientRuntimeContext, string, T> create;
        private List<T> items;

        public ClientObjectCollection(ClientRuntimeContext context, string resourceUri, Func<ClientRuntimeContext, string, T> create)
            : base(context, resourceUri)
        {
            this.create = create;
        }

        public int Count
        {
            get { return this.Items.Count; }
        }

        private List<T> Items
        {
            get
            {
                if (this.items == null)
                {
                    throw new CollectionNotInitializedException();
                }
                return this.items;
            }
        }

        internal override void Populate(Dictionary<string, object> data)
        {
            object results;
            if (!data.TryGetValue("results", out results))
            {
                data.TryGetValue("value", out results);
            }
            var list = new List<T>();
            var array = results as object[];
            if (array == null && results is ArrayList)
            {
                array = ((ArrayList)results).ToArray();
            }
            if (array != null)
            {
                int index = 0;
                foreach (var entry in array.OfType<Dictionary<string, object>>())
                {
                    T item = this.create(this.Context, this.ResourceUri + "(" + index.ToString(CultureInfo.InvariantCulture) + ")");
                    item.Populate(entry);
                    list.Add(item);
                    index++;
                }
            }
            this.items = list;
        }

        public IEnumerator<T> GetEnumerator()
        {
            return this.Items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }

    public partial class CollectionNotInitializedException : InvalidOperationException
    {
        public CollectionNotInitializedException()
            : base("The collection has not been initialized. It has not been requested or the request has not been executed. It may need to be explicitly requested.")
        {
        }
    }
}
