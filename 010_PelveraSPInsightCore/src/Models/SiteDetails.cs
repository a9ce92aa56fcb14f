/*
 * Describes a target site for XML storage: its URL, web application, site collection, list and web
 * ids, scope, server versions, sign-in provider and authentication mode, and the account to
 * connect as. The federated user name, the shared-credential flag, the password and the derived
 * display text are kept out of the XML.
 */
using System;
using System.Xml.Serialization;
using Pelvera.SharePoint.Remoting.RequestManagement;
using Pelvera.Windows.Application.Text;

namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("SiteDetails",
    Namespace = "http://schemas.pelvera.com/GenC2/sitedetails/")]
    public class SiteDetails
    {
        [XmlAttribute]
        public int WebApplicationId;
        [XmlIgnore]
        public string FederatedUserName = "";
        [XmlAttribute]
        public string URL = "";
        [XmlAttribute]
        public Guid WebApplicationUniqueId = Guid.Empty;
        [XmlAttribute]
        public int Scope;
        /// <summary>
        /// XmlSerializer writes enum attributes such as ListType, Provider and AuthenticationMode
        /// as their enum member names.
        /// </summary>
        [XmlAttribute]
        public ListType ListType;
        [XmlAttribute]
        public bool IsRootWeb = false;
        [XmlAttribute]
        public string SiteCollectionURL = "";
        [XmlIgnore]
        public bool HasSharedCredentials = false;
        [XmlAttribute]
        public string ListId = "";
        [XmlAttribute]
        public string WebId = "";
        [XmlAttribute]
        public bool UseCurrentlyLoggedOnUser = true;
        [XmlIgnore]
        public string UserContextString
        {
            // Produces the same text as the agent settings. It gives the logged-on-user phrase
            // when that flag is set; otherwise it gives "Use <name> credential", with
            // DomainUserName wrapped by StringFormat.Quotes, or a blank result when no domain user
            // name is stored.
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
        public string DomainUserNameToPerformTrialSearch = "";
        [XmlAttribute]
        public string DomainUserName = "";
        [XmlAttribute]
        public string UserId = "";
        [XmlAttribute]
        public StsProvider Provider;
        [XmlAttribute]
        public SPAuthenticationMode AuthenticationMode;
        [XmlAttribute]
        public string ServerVersion = "";
        [XmlAttribute]
        public string ServerFullVersion = "";
        [XmlIgnore]
        public string Password = "";
    }
}
