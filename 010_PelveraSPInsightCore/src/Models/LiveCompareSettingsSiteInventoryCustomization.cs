/*
 * Holds the inventory customization options of a live-compare site setting, read from and written
 * to XML as three attributes of one element whose type is left anonymous in the schema.
 * XmlSerializer builds the object first and then sets only the attributes it finds, so a document
 * that omits one keeps the field default: customization off, Settings "Full", ObjectType "Site".
 */
namespace Pelvera.SPInsight.Core.Models
{
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    public class LiveCompareSettingsSiteInventoryCustomization
    {
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool ApplyCustomization
        {
            get
            {
                return _ApplyCustomization;
            }
            set
            {
                _ApplyCustomization = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Settings
        {
            get
            {
                return _Settings;
            }
            set
            {
                _Settings = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string ObjectType
        {
            get
            {
                return _ObjectType;
            }
            set
            {
                _ObjectType = value;
            }
        }

        /// <summary>
        /// Defaults to false, so customization stays off unless the attribute is present and set to
        /// true.
        /// </summary>
        private bool _ApplyCustomization;
        private string _Settings = "Full";
        private string _ObjectType = "Site";
    }
}
