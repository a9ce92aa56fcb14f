/*
 * Carries inventory options as XML attributes: a customization flag that starts false, plus
 * Settings and ObjectType text, both blank until set.
 */
using System.Xml.Serialization;
namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("InventoryDetails",
    Namespace = "http://schemas.pelvera.com/GenC2/inventorydetails/")]
    public class InventoryDetails
    {
        [XmlAttribute]
        public bool ApplyCustomization = false;

        [XmlAttribute]
        public string Settings = "";

        [XmlAttribute]
        public string ObjectType = "";
    }
}
