// Stand-in for the maker's remoting library (Pelvera.SharePoint.Remoting.dll): the exceptions of
// Pelvera.SharePoint.Remoting.Exceptions that the remote calls throw.
using System;
using System.Net;
using System.Xml;

namespace Pelvera.SharePoint.Remoting.Exceptions
{
    /// <summary>An address that is not an absolute http(s) URL, or that no web answers for.</summary>
    public partial class InvalidSiteUrlException : Exception
    {
        public InvalidSiteUrlException(string url)
            : base("'" + url + "' is not the address of a SharePoint site.")
        {
        }
    }

    public partial class AuthenticationFailedException : Exception
    {
        public AuthenticationFailedException(string message)
            : base(message)
        {
        }
    }

    /// <summary>A SOAP fault sent back by a SharePoint web service.</summary>
    public partial class SoapServerException : Exception
    {
        public SoapServerException(string message)
            : base(message)
        {
        }

        public SoapServerException(string message, Exception inner)
            : base(message, inner)
        {
        }

        internal static Exception FromFault(string text, WebException inner)
        {
            try
            {
                var document = new XmlDocument();
                document.LoadXml(text);
                var errorString = document.GetElementsByTagName("errorstring", "http://schemas.microsoft.com/sharepoint/soap/");
                var faultString = document.GetElementsByTagName("faultstring");
                string message = errorString.Count > 0 ? errorString[0].InnerText.Trim() : faultString.Count > 0 ? faultString[0].InnerText.Trim() : inner.Message;
                return new SoapServerException(message, inner);
            }
            catch (XmlException)
            {
                return inner;
            }
        }
    }
}
