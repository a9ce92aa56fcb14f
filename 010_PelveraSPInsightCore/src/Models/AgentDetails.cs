/*
 * Holds an agent's connection settings as XML attributes: its name, its port, and whether to
 * connect as the logged-on user or as a named domain account. Only the password and the derived
 * display text are kept out of the XML.
 */
using System.Xml.Serialization;
using Pelvera.Windows.Application.Text;

namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("AgentDetails",
    Namespace = "http://schemas.pelvera.com/GenC2/agentdetails/")]
    public class AgentDetails
    {
        [XmlAttribute]
        public string AgentName = "";

        [XmlAttribute]
        public string AgentPortNumber = "";

        [XmlAttribute]
        public bool UseCurrentlyLoggedOnUser = true;

        [XmlIgnore]
        public string UserContextString
        {
            // When UseCurrentlyLoggedOnUser is set, the logged-on-user phrase is returned.
            // Otherwise a non-blank DomainUserName gives "Use <name> credential", with the name
            // wrapped by StringFormat.Quotes, and a blank name gives a blank result.
            get
            {
                if (UseCurrentlyLoggedOnUser)
                {
                    return "Use currently logged on user";
                }
                else
                {
                    string credentialUserName = DomainUserName;
                    if (credentialUserName != "")
                    {
                        return "Use " + StringFormat.Quotes(credentialUserName) + " credential";
                    }
                }
                return "";
            }
        }

        [XmlAttribute]
        public bool SaveCredentials = false;

        [XmlAttribute]
        public string DomainUserName = "";

        [XmlIgnore]
        public string Password = "";
    }
}
