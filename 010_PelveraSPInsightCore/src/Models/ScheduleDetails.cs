/*
 * Holds a schedule's export, email and publish settings as public fields that XmlSerializer writes
 * as attributes of a single element. It carries data only; each bool flag sits beside the path,
 * name and address fields for its step.
 */
using System.Xml.Serialization;
using Pelvera.SharePoint.Remoting.RequestManagement;

namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("", Namespace = "http://schemas.pelvera.com/GenC2/scheduledetails/")]
    public class ScheduleDetails
    {
        #region Attributes

        [XmlAttribute]
        public bool isExportNeeded;

        [XmlAttribute]
        public bool isEmailNeeded;

        /// <summary>
        /// String fields start as empty strings rather than null, so a new instance writes each of
        /// them as an empty attribute, because XmlSerializer omits attributes whose string is null.
        /// </summary>
        [XmlAttribute]
        public string exportPath = "";

        [XmlAttribute]
        public string exportFileName = "";

        [XmlAttribute]
        public string toAddress = "";

        [XmlAttribute]
        public string emailDescription = "";

        [XmlAttribute]
        public bool isPublishNeeded;

        [XmlAttribute]
        public string publishPath = "";

        [XmlAttribute]
        public string publishFileName = "";

        [XmlAttribute]
        public string publishUserName = "";

        [XmlAttribute]
        public SPAuthenticationMode publishAuthendicationMode;

        [XmlAttribute]
        public string publishListTitle = "";

        [XmlAttribute]
        public string publishOption = "";

        [XmlAttribute]
        public string ScheduleStartTime = "";

        #endregion Attributes
    }
}
