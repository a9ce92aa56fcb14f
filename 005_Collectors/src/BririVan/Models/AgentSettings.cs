/*
 * Holds an agent's name, port number, user name and farm type. XmlSerializer writes each one as an
 * XML attribute in the declared namespace, and each defaults to an empty string.
 */
using System;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using System.IO;
using System.Xml.Schema;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using Microsoft.Win32;

namespace BririVan.Models
{
    [Serializable]
    [XmlType("AgentSettings", Namespace = "http://schemas.pelvera.com/DockitSPMgrService/AgentSettings/")]
    public class AgentSettings
    {
        [XmlAttribute]
        public String AgentName = String.Empty;
        [XmlAttribute]
        public String PortNumber = String.Empty;
        [XmlAttribute]
        public String UserName = String.Empty;
        [XmlAttribute]
        public String FarmType = String.Empty;
    }
}
