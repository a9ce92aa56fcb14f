using System.Xml;


namespace BririVan.Watchdog
{
    /// <summary>
    /// This interface represent to watchdog framework
    /// </summary>
    public interface IFSMessageListener
    {
        /// <summary>
        /// The message comes as an XPathDocument, so a listener reads it but cannot change it.
        /// </summary>
        void ProcessRequest(System.Xml.XPath.XPathDocument message);
    }
}
