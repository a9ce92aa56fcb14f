// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): HttpRequestManager,
// the object that talks to one SharePoint site. Every call is a real HTTP request to the URL it is
// given (SOAP web services under /_vti_bin, plain GET/PUT/DELETE for files), signed in with the
// credentials and the SPAuthenticationMode it was created with, and carrying the request parity
// token in the X-RequestParity header. Connect reports a failure in its message argument and
// returns null; the SOAP calls throw the WebException (or SoapServerException) they meet.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using Microsoft.SharePoint.Client;
using Pelvera.SharePoint.Remoting.Exceptions;

namespace Pelvera.SharePoint.Remoting.RequestManagement
{
    public partial class HttpRequestManager
    {
        internal const string ParityHeaderName = "X-RequestParity";
        private const string SoapNamespace = "http://schemas.microsoft.com/sharepoint/soap/";

        private readonly object sync = new object();
        private readonly List<HttpWebRequest> running = new List<HttpWebRequest>();
        private bool formsSignedIn;

        public HttpRequestManager(ICredentials credentials, string requestParity, SPAuthenticationMode authenticationMode)
            : this(credentials, requestParity, authenticationMode, StsProvider.None, null)
        {
        }

        public HttpRequestManager(ICredentials credentials, string requestParity, SPAuthenticationMode authenticationMode, System.Windows.Forms.Form form)
            : this(credentials, requestParity, authenticationMode, StsProvider.None, form)
        {
        }

        public HttpRequestManager(ICredentials credentials, string requestParity, StsProvider provider)
            : this(credentials, requestParity, SPAuthenticationMode.Default, provider, null)
        {
        }

        public HttpRequestManager(ICredentials credentials, string requestParity, SPAuthenticationMode authenticationMode, StsProvider provider, System.Windows.Forms.Form form)
        {
            this.RequestParity = requestParity;
            this.AuthenticationMode = authenticationMode;
            this.Provider = provider;
            this.OwnerForm = form;
            this.Cookies = new CookieContainer();
            this.Timeout = 100000;
            if (credentials == null && (authenticationMode == SPAuthenticationMode.Default || authenticationMode == SPAuthenticationMode.Windows
                || authenticationMode == SPAuthenticationMode.Claims || authenticationMode == SPAuthenticationMode.UsingNetworkCredentialWithKerberos))
            {
                credentials = CredentialCache.DefaultNetworkCredentials;
            }
            this.Credentials = credentials;
        }

        /// <summary>The credentials requests are signed in with (the current user's when none were given in a Windows mode).</summary>
        public ICredentials Credentials { get; private set; }

        /// <summary>The security token service the site signs in through (kept with the site's settings).</summary>
        public StsProvider Provider { get; set; }

        internal string RequestParity { get; private set; }
        internal SPAuthenticationMode AuthenticationMode { get; private set; }
        internal System.Windows.Forms.Form OwnerForm { get; private set; }

        /// <summary>Session cookies (forms, claims and STS sign-in keep theirs here).</summary>
        internal CookieContainer Cookies { get; private set; }

        internal int Timeout { get; set; }

        /// <summary>
        /// Opens the web that holds <paramref name="url"/> (a web, list, folder or page address).
        /// On failure the reason is put in <paramref name="message"/> and null is returned.
        /// </summary>
        public SPWeb Connect(string url, ref string message, System.Windows.Forms.Form form = null)
        {
            try
            {
                Uri uri = ParseSiteUrl(url);
                if (form != null)
                {
                    this.OwnerForm = form;
                }
                this.EnsureSignedIn(uri.GetLeftPart(UriPartial.Authority) + uri.AbsolutePath.TrimEnd('/'));
                string pageUrl = uri.AbsoluteUri.TrimEnd('/');
                string webUrl = this.WebUrlFromPageUrl(pageUrl);
                var web = new SPWeb(this, webUrl);
                web.LoadWebProperties();
                message = "";
                return web;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return null;
            }
        }

        /// <summary>A CSOM context on <paramref name="url"/>, signed in the same way as this manager.</summary>
        public ClientContext CreateClientContext(string url)
        {
            var context = new ClientContext(ParseSiteUrl(url).AbsoluteUri.TrimEnd('/'));
            context.RequestTimeout = this.Timeout;
            context.CookieContainer = this.Cookies;
            switch (this.AuthenticationMode)
            {
                case SPAuthenticationMode.Anonymous:
                case SPAuthenticationMode.Credentials:
                case SPAuthenticationMode.Claims2010:
                    context.AuthenticationMode = ClientAuthenticationMode.Anonymous;
                    break;
                case SPAuthenticationMode.Forms:
                    var credential = this.Credentials as NetworkCredential;
                    context.AuthenticationMode = ClientAuthenticationMode.FormsAuthentication;
                    context.FormsAuthenticationLoginInfo = new FormsAuthenticationLoginInfo(credential == null ? "" : credential.UserName, credential == null ? "" : credential.Password);
                    break;
                default:
                    context.AuthenticationMode = ClientAuthenticationMode.Default;
                    context.Credentials = this.CredentialsFor(new Uri(context.Url));
                    break;
            }
            string parity = this.RequestParity;
            context.ExecutingWebRequest += (sender, e) =>
            {
                if (parity != null)
                {
                    e.WebRequestExecutor.RequestHeaders[ParityHeaderName] = parity;
                }
            };
            return context;
        }

        /// <summary>Aborts the requests of this manager of the given kind that are still running.</summary>
        public void CancelRequest(RequestType requestType)
        {
            List<HttpWebRequest> requests;
            lock (this.sync)
            {
                requests = new List<HttpWebRequest>(this.running);
            }
            foreach (var request in requests)
            {
                bool soap = request.Headers["SOAPAction"] != null;
                if (requestType == RequestType.All || (requestType == RequestType.Soap && soap) || (requestType != RequestType.Soap && !soap))
                {
                    request.Abort();
                }
            }
        }

        internal static Uri ParseSiteUrl(string url)
        {
            Uri uri;
            if (string.IsNullOrEmpty(url) || !Uri.TryCreate(url.Trim(), UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
            {
                throw new InvalidSiteUrlException(url);
            }
            return uri;
        }

        private ICredentials CredentialsFor(Uri uri)
        {
            var network = this.Credentials as NetworkCredential;
            if (network == null || network == CredentialCache.DefaultNetworkCredentials)
            {
                return this.AuthenticationMode == SPAuthenticationMode.Anonymous ? null : this.Credentials;
            }
            var prefix = new Uri(uri.GetLeftPart(UriPartial.Authority));
            var cache = new CredentialCache();
            switch (this.AuthenticationMode)
            {
                case SPAuthenticationMode.Anonymous:
                case SPAuthenticationMode.Forms:
                case SPAuthenticationMode.Credentials:
                case SPAuthenticationMode.Claims2010:
                    return null;
                case SPAuthenticationMode.UsingNetworkCredential:
                    cache.Add(prefix, "NTLM", network);
                    break;
                case SPAuthenticationMode.UsingNetworkCredentialWithKerberos:
                    cache.Add(prefix, "Negotiate", network);
                    cache.Add(prefix, "Kerberos", network);
                    break;
                default:
                    cache.Add(prefix, "Negotiate", network);
                    cache.Add(prefix, "NTLM", network);
                    cache.Add(prefix, "Digest", network);
                    cache.Add(prefix, "Basic", network);
                    break;
            }
            return cache;
        }

        /// <summary>A request to <paramref name="url"/>, signed in as this manager is.</summary>
        internal HttpWebRequest CreateRequest(string url, string method)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            request.Timeout = this.Timeout;
            request.CookieContainer = this.Cookies;
            request.AllowAutoRedirect = true;
            request.UserAgent = "Mozilla/4.0 (compatible; MSIE 4.01; Windows NT; MS Web Services Client Protocol)";
            var credentials = this.CredentialsFor(request.RequestUri);
            if (credentials != null)
            {
                request.Credentials = credentials;
            }
            if (this.RequestParity != null)
            {
                request.Headers[ParityHeaderName] = this.RequestParity;
            }
            return request;
        }

        internal HttpWebResponse Send(HttpWebRequest request, byte[] body)
        {
            lock (this.sync)
            {
                this.running.Add(request);
            }
            try
            {
                if (body != null)
                {
                    request.ContentLength = body.Length;
                    using (var stream = request.GetRequestStream())
                    {
                        stream.Write(body, 0, body.Length);
                    }
                }
                return (HttpWebResponse)request.GetResponse();
            }
            finally
            {
                lock (this.sync)
                {
                    this.running.Remove(request);
                }
            }
        }

        /// <summary>The status of a request to <paramref name="url"/> (404 and other errors included, no exception for them).</summary>
        internal HttpStatusCode Probe(string url, string method, out WebHeaderCollection headers)
        {
            var request = this.CreateRequest(url, method);
            try
            {
                using (var response = this.Send(request, null))
                {
                    headers = response.Headers;
                    return response.StatusCode;
                }
            }
            catch (WebException ex)
            {
                var response = ex.Response as HttpWebResponse;
                if (response == null)
                {
                    throw;
                }
                headers = response.Headers;
                HttpStatusCode code = response.StatusCode;
                response.Close();
                return code;
            }
        }

        /// <summary>
        /// Calls <paramref name="method"/> of the SOAP web service <paramref name="service"/> of the web at
        /// <paramref name="webUrl"/> and returns the element that holds its result.
        /// </summary>
        internal XmlElement Soap(string webUrl, string service, string method, string parametersXml, out WebHeaderCollection headers)
        {
            var request = this.CreateRequest(webUrl.TrimEnd('/') + "/_vti_bin/" + service + ".asmx", "POST");
            request.ContentType = "text/xml; charset=utf-8";
            request.Headers["SOAPAction"] = SoapNamespace + method;
            string envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><"
                + method + " xmlns=\"" + SoapNamespace + "\">" + (parametersXml ?? "") + "</" + method + "></soap:Body></soap:Envelope>";
            string text;
            try
            {
                using (var response = this.Send(request, Encoding.UTF8.GetBytes(envelope)))
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    headers = response.Headers;
                    text = reader.ReadToEnd();
                }
            }
            catch (WebException ex)
            {
                var response = ex.Response as HttpWebResponse;
                if (response == null || response.StatusCode != HttpStatusCode.InternalServerError)
                {
                    throw;
                }
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    text = reader.ReadToEnd();
                }
                throw SoapServerException.FromFault(text, ex);
            }
            var document = new XmlDocument();
            document.LoadXml(text);
            var result = document.GetElementsByTagName(method + "Result", SoapNamespace);
            if (result.Count > 0)
            {
                return (XmlElement)result[0];
            }
            var responseElement = document.GetElementsByTagName(method + "Response", SoapNamespace);
            if (responseElement.Count > 0)
            {
                return (XmlElement)responseElement[0];
            }
            throw new SoapServerException("The answer of " + service + ".asmx holds no " + method + " result.");
        }

        internal XmlElement Soap(string webUrl, string service, string method, string parametersXml)
        {
            WebHeaderCollection headers;
            return this.Soap(webUrl, service, method, parametersXml, out headers);
        }

        internal static string Param(string name, string value)
        {
            return "<" + name + ">" + System.Security.SecurityElement.Escape(value ?? "") + "</" + name + ">";
        }

        private string WebUrlFromPageUrl(string pageUrl)
        {
            // The service is asked below the address itself (less a page name): SharePoint
            // answers /_vti_bin under any path of a web.
            string baseUrl = pageUrl;
            string last = baseUrl.Substring(baseUrl.LastIndexOf('/') + 1);
            if (last.IndexOf('.') >= 0 && baseUrl.IndexOf('/', baseUrl.IndexOf("//", StringComparison.Ordinal) + 2) > 0)
            {
                baseUrl = baseUrl.Substring(0, baseUrl.LastIndexOf('/'));
            }
            var result = this.Soap(baseUrl, "Webs", "WebUrlFromPageUrl", Param("pageUrl", pageUrl));
            string webUrl = result.InnerText.Trim();
            if (webUrl.Length == 0)
            {
                throw new InvalidSiteUrlException(pageUrl);
            }
            return webUrl.TrimEnd('/');
        }

        private void EnsureSignedIn(string url)
        {
            if (this.AuthenticationMode != SPAuthenticationMode.Forms || this.formsSignedIn)
            {
                return;
            }
            var credential = this.Credentials as NetworkCredential;
            if (credential == null)
            {
                throw new AuthenticationFailedException("Forms sign-in needs a user name and a password.");
            }
            var result = this.Soap(url, "Authentication", "Login", Param("username", credential.UserName) + Param("password", credential.Password));
            var code = result.GetElementsByTagName("ErrorCode", SoapNamespace);
            if (code.Count == 0 || code[0].InnerText != "NoError")
            {
                throw new AuthenticationFailedException("Forms sign-in was refused: " + (code.Count == 0 ? result.InnerText : code[0].InnerText));
            }
            this.formsSignedIn = true;
        }
    }
}
