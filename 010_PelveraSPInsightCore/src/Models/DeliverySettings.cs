/*
 * Records how a finished report is delivered, serialized as XML attributes: whether to export it
 * to FileName under ExportPath, the OpenAfterCompletion and TagTimeStamp choices, and whether to
 * email it to EmailAddress. Every flag starts false and every text starts blank.
 */
using System.Xml.Serialization;

namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("DeliverySettings",
    Namespace = "http://schemas.pelvera.com/GenC2/deliverysettings/")]
    public class DeliverySettings
    {
        [XmlAttribute]
        public bool IsExportNeeded = false;

        [XmlAttribute]
        public bool OpenAfterCompletion = false;

        [XmlAttribute]
        public bool TagTimeStamp = false;

        [XmlAttribute]
        public string FileName = "";

        [XmlAttribute]
        public string ExportPath = "";

        [XmlAttribute]
        public bool IsEmailNeeded = false;

        [XmlAttribute]
        public string EmailAddress = "";
    }
}
