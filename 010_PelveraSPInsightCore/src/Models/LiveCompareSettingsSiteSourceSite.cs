/*
 * Describes the source site that a live compare reads from: its URL, web and list identifiers,
 * list type, scope, server version, sign-in choices, and authentication provider and mode.
 * XmlSerializer maps nearly every member to an attribute on one anonymous-typed element. Each
 * property simply passes through to a private backing field, with no checks or derived values.
 * String identifiers start empty rather than null, so a document that omits those attributes still
 * yields empty strings.
 */
namespace Pelvera.SPInsight.Core.Models
{
    using Pelvera.SharePoint.Remoting.RequestManagement;
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    public class LiveCompareSettingsSiteSourceSite
    {
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string URL
        {
            get
            {
                return _URL;
            }
            set
            {
                _URL = value;
            }
        }

        /// <summary>
        /// This property has no XmlAttribute, so XmlSerializer writes it as a child element rather
        /// than an attribute. Unlike the other strings it starts as null, and while it stays null
        /// no element is written for it.
        /// </summary>
        public string SiteCollectionUrl { get; set; }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string ListId
        {
            get
            {
                return _ListId;
            }
            set
            {
                _ListId = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string WebId
        {
            get
            {
                return _WebId;
            }
            set
            {
                _WebId = value;
            }
        }

        /// <summary>
        /// IsRootWeb is a public field rather than a property, but XmlSerializer still writes it as
        /// an attribute. It defaults to false.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool IsRootWeb;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public ListType ListType
        {
            get
            {
                return _ListType;
            }
            set
            {
                _ListType = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Scope
        {
            get
            {
                return _Scope;
            }
            set
            {
                _Scope = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool UseCurrentlyLoggedOnUser
        {
            get
            {
                return _UseCurrentlyLoggedOnUser;
            }
            set
            {
                _UseCurrentlyLoggedOnUser = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string DomainUserNameToPerformTrialSearch
        {
            get
            {
                return _DomainUserNameToPerformTrialSearch;
            }
            set
            {
                _DomainUserNameToPerformTrialSearch = value;
            }
        }
        
        /// <summary>
        /// This class only stores the flag next to DomainUserName as a boolean attribute and does
        /// nothing with it itself.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool SaveCredentials
        {
            get
            {
                return _SaveCredentials;
            }
            set
            {
                _SaveCredentials = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string DomainUserName
        {
            get
            {
                return _DomainUserName;
            }
            set
            {
                _DomainUserName = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int UserId
        {
            get
            {
                return _UserId;
            }
            set
            {
                _UserId = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int ServerVersion
        {
            get
            {
                return _ServerVersion;
            }
            set
            {
                _ServerVersion = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public StsProvider Provider
        {
            get
            {
                return _Provider;
            }
            set
            {
                _Provider = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public SPAuthenticationMode AuthenticationMode
        {
            get
            {
                return _AuthenticationMode;
            }
            set
            {
                _AuthenticationMode = value;
            }
        }

        /// <summary>
        /// The empty-string defaults keep URL, WebId, ListId and both user names non-null after
        /// construction or deserialization, until a caller assigns null through a setter.
        /// </summary>
        private string _URL = string.Empty;
        private string _WebId = string.Empty;
        private string _ListId = string.Empty;
        private ListType _ListType;
        private int _Scope;
        private bool _UseCurrentlyLoggedOnUser;
        private string _DomainUserNameToPerformTrialSearch = string.Empty;
        private bool _SaveCredentials;
        private string _DomainUserName = string.Empty;
        /// <summary>
        /// The numeric and enum fields start at zero, and each keeps that value when its attribute
        /// is missing from the XML.
        /// </summary>
        private int _UserId;
        private int _ServerVersion;
        private StsProvider _Provider;
        private SPAuthenticationMode _AuthenticationMode;
    }
}
