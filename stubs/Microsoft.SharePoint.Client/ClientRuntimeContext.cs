// Stand-in for SharePoint's client object model (Microsoft.SharePoint.Client.Runtime.dll):
// ClientRuntimeContext / ClientContext. Load() queues the objects and the properties asked for;
// ExecuteQuery() fetches each queued object from the site's REST endpoint (/_api, OData verbose
// JSON) with the context's credentials and fills it. When nothing answers, the WebException of
// the request reaches the caller, as with the real library.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace Microsoft.SharePoint.Client
{
    public enum ClientAuthenticationMode
    {
        Default = 0,
        FormsAuthentication = 1,
        Anonymous = 2
    }

    public partial class FormsAuthenticationLoginInfo
    {
        public FormsAuthenticationLoginInfo(string loginName, string password)
        {
            this.LoginName = loginName;
            this.Password = password;
        }

        public string LoginName { get; private set; }
        public string Password { get; private set; }
    }

    public partial class WebRequestEventArgs : EventArgs
    {
        public WebRequestEventArgs(WebRequestExecutor executor)
        {
            this.WebRequestExecutor = executor;
        }

        public WebRequestExecutor WebRequestExecutor { get; private set; }
    }

    public partial class WebRequestExecutor
    {
        internal WebRequestExecutor(HttpWebRequest request)
        {
            this.WebRequest = request;
        }

        public HttpWebRequest WebRequest { get; private set; }
        public WebHeaderCollection RequestHeaders { get { return this.WebRequest.Headers; } }
    }

    /// <summary>The error text the server sent back for a request (an OData error body).</summary>
    public partial class ServerException : Exception
    {
        public ServerException(string message)
            : base(message)
        {
        }
    }

    public partial class PropertyOrFieldNotInitializedException : InvalidOperationException
    {
        public PropertyOrFieldNotInitializedException(string name)
            : base("The property or field '" + name + "' has not been initialized. It has not been requested or the request has not been executed. It may need to be explicitly requested.")
        {
        }
    }

    public partial class ClientRuntimeContext
    {
        private readonly List<PendingLoad> pending = new List<PendingLoad>();
        private string formDigest;

        public ClientRuntimeContext(string webFullUrl)
        {
            if (webFullUrl == null)
            {
                throw new ArgumentNullException("webFullUrl");
            }
            Uri uri;
            if (!Uri.TryCreate(webFullUrl, UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
            {
                throw new ArgumentException("The URL must be an absolute http or https URL.", "webFullUrl");
            }
            this.Url = webFullUrl.TrimEnd('/');
            this.RequestTimeout = 180000;
            this.CookieContainer = new CookieContainer();
        }

        public string Url { get; private set; }
        public ICredentials Credentials { get; set; }
        public int RequestTimeout { get; set; }
        public ClientAuthenticationMode AuthenticationMode { get; set; }
        public FormsAuthenticationLoginInfo FormsAuthenticationLoginInfo { get; set; }
        public CookieContainer CookieContainer { get; set; }

        public event EventHandler<WebRequestEventArgs> ExecutingWebRequest;

        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) where T : ClientObject
        {
            if (clientObject == null)
            {
                throw new ArgumentNullException("clientObject");
            }
            var load = new PendingLoad(clientObject);
            if (retrievals != null)
            {
                foreach (var retrieval in retrievals)
                {
                    load.AddPath(RetrievalPath(retrieval.Body));
                }
            }
            this.pending.Add(load);
        }

        public void ExecuteQuery()
        {
            var loads = this.pending.ToList();
            this.pending.Clear();
            foreach (var load in loads)
            {
                load.Target.Refresh(this, load.ExpandPaths());
            }
        }

        // "m => m.File.TimeCreated" gives "File/TimeCreated"; a scalar at the end is dropped later.
        private static string RetrievalPath(Expression body)
        {
            var parts = new List<string>();
            while (body != null)
            {
                if (body.NodeType == ExpressionType.Convert || body.NodeType == ExpressionType.ConvertChecked)
                {
                    body = ((UnaryExpression)body).Operand;
                }
                else if (body is MemberExpression)
                {
                    var member = (MemberExpression)body;
                    parts.Insert(0, member.Member.Name);
                    body = member.Expression;
                }
                else if (body is MethodCallExpression && ((MethodCallExpression)body).Method.Name == "Include")
                {
                    body = ((MethodCallExpression)body).Arguments[0];
                }
                else
                {
                    break;
                }
            }
            return string.Join("/", parts);
        }

        internal HttpWebRequest CreateRequest(string url, string method)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            request.Accept = "application/json;odata=verbose";
            request.Timeout = this.RequestTimeout;
            request.CookieContainer = this.CookieContainer;
            request.UserAgent = "Mozilla/4.0 (compatible; MSIE 4.01; Windows NT; MS Client Object Model)";
            if (this.AuthenticationMode == ClientAuthenticationMode.Default)
            {
                request.Credentials = this.Credentials ?? CredentialCache.DefaultCredentials;
            }
            else if (this.AuthenticationMode == ClientAuthenticationMode.FormsAuthentication)
            {
                this.EnsureFormsLogin();
            }
            var handler = this.ExecutingWebRequest;
            if (handler != null)
            {
                handler(this, new WebRequestEventArgs(new WebRequestExecutor(request)));
            }
            return request;
        }

        // Forms sign-in goes through the site's Authentication.asmx web service, which sets the
        // FedAuth/.ASPXAUTH cookie in the context's cookie container.
        private void EnsureFormsLogin()
        {
            var info = this.FormsAuthenticationLoginInfo;
            if (info == null || this.CookieContainer.GetCookies(new Uri(this.Url)).Count > 0)
            {
                return;
            }
            var request = (HttpWebRequest)WebRequest.Create(this.Url + "/_vti_bin/Authentication.asmx");
            request.Method = "POST";
            request.ContentType = "text/xml; charset=utf-8";
            request.Headers["SOAPAction"] = "http://schemas.microsoft.com/sharepoint/soap/Login";
            request.CookieContainer = this.CookieContainer;
            request.Timeout = this.RequestTimeout;
            string body = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><Login xmlns=\"http://schemas.microsoft.com/sharepoint/soap/\"><username>"
                + System.Security.SecurityElement.Escape(info.LoginName) + "</username><password>"
                + System.Security.SecurityElement.Escape(info.Password) + "</password></Login></soap:Body></soap:Envelope>";
            byte[] bytes = Encoding.UTF8.GetBytes(body);
            using (var stream = request.GetRequestStream())
            {
                stream.Write(bytes, 0, bytes.Length);
            }
            using (var response = (HttpWebResponse)request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream()))
            {
                string text = reader.ReadToEnd();
                if (text.IndexOf("<ErrorCode>NoError</ErrorCode>", StringComparison.OrdinalIgnoreCase) < 0)
                {
                    throw new ServerException("Forms sign-in was refused by " + this.Url);
                }
            }
        }

        /// <summary>Sends one request and returns the "d" object of the OData verbose answer.</summary>
        internal Dictionary<string, object> Send(string url, string method, string jsonBody)
        {
            var request = this.CreateRequest(url, method);
            if (method == "POST")
            {
                request.ContentType = "application/json;odata=verbose";
                if (!url.EndsWith("/_api/contextinfo", StringComparison.OrdinalIgnoreCase))
                {
                    request.Headers["X-RequestDigest"] = this.GetFormDigest();
                }
                byte[] bytes = Encoding.UTF8.GetBytes(jsonBody ?? "");
                request.ContentLength = bytes.Length;
                using (var stream = request.GetRequestStream())
                {
                    stream.Write(bytes, 0, bytes.Length);
                }
            }
            string text;
            try
            {
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    text = reader.ReadToEnd();
                }
            }
            catch (WebException ex)
            {
                var error = ex.Response as HttpWebResponse;
                if (error == null)
                {
                    throw;
                }
                string errorText;
                using (var reader = new StreamReader(error.GetResponseStream()))
                {
                    errorText = reader.ReadToEnd();
                }
                throw ToServerException(errorText, ex);
            }
            var parsed = Json.Parse(text) as Dictionary<string, object>;
            if (parsed == null)
            {
                throw new ServerException("The answer of " + url + " is not an OData object.");
            }
            object d;
            return parsed.TryGetValue("d", out d) && d is Dictionary<string, object> ? (Dictionary<string, object>)d : parsed;
        }

        private static Exception ToServerException(string errorText, WebException inner)
        {
            try
            {
                var parsed = Json.Parse(errorText) as Dictionary<string, object>;
                var error = parsed != null && parsed.ContainsKey("error") ? parsed["error"] as Dictionary<string, object> : null;
                if (error != null)
                {
                    var message = error.ContainsKey("message") ? error["message"] as Dictionary<string, object> : null;
                    return new ServerException(message != null && message.ContainsKey("value") ? Convert.ToString(message["value"]) : inner.Message);
                }
            }
            catch (ArgumentException)
            {
            }
            return inner;
        }

        private string GetFormDigest()
        {
            if (this.formDigest == null)
            {
                var info = this.Send(this.Url + "/_api/contextinfo", "POST", "");
                object value;
                if (info.TryGetValue("GetContextWebInformation", out value) && value is Dictionary<string, object>)
                {
                    info = (Dictionary<string, object>)value;
                }
                this.formDigest = info.ContainsKey("FormDigestValue") ? Convert.ToString(info["FormDigestValue"]) : "";
            }
            return this.formDigest;
        }

        private sealed partial class PendingLoad
        {
            private readonly List<string> paths = new List<string>();

            public PendingLoad(ClientObject target)
            {
                this.Target = target;
            }

            public ClientObject Target { get; private set; }

            public void AddPath(string path)
            {
                if (!string.IsNullOrEmpty(path))
                {
                    this.paths.Add(path);
                }
            }

            // Navigation properties (objects and collections) are expanded; scalars come by default.
            public IList<string> ExpandPaths()
            {
                var result = new List<string>();
                foreach (string path in this.paths)
                {
                    string[] parts = path.Split('/');
                    Type type = this.Target.GetType();
                    var kept = new List<string>();
                    foreach (string part in parts)
                    {
                        var property = type.GetProperty(part);
                        if (property == null || !typeof(ClientObject).IsAssignableFrom(property.PropertyType))
                        {
                            break;
                        }
                        kept.Add(part);
                        type = property.PropertyType;
                    }
                    if (kept.Count > 0)
                    {
                        result.Add(string.Join("/", kept));
                    }
                }
                return result.Distinct().ToList();
            }
        }
    }

    public partial class ClientContext : ClientRuntimeContext
    {
        private Web web;

        public ClientContext(string webFullUrl)
            : base(webFullUrl)
        {
        }

        public Web Web
        {
            get { return this.web ?? (this.web = new Web(this, this.Url + "/_api/web")); }
        }

    }

    internal static partial class Json
    {
        public static object Parse(string text)
        {
            var serializer = new JavaScriptSerializer { MaxJsonLength = int.MaxValue, RecursionLimit = 1000 };
            return serializer.DeserializeObject(text);
        }

        public static string Quote(string value)
        {
            return new JavaScriptSerializer().Serialize(value);
        }
    }
}
