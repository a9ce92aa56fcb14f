/*
 * Holds one report's parameters as XML attributes: its name, URL and scope, a date range as text,
 * a day count or start and end dates, and the requesting user. It also holds the category, the AD
 * scope, the AD user names, the AD server name, the list templates and the last-visited-date flag.
 */
using System;
using System.Xml.Serialization;

namespace Pelvera.SPInsight.Core.Models
{
    [XmlType("ReportDetails",
    Namespace = "http://schemas.pelvera.com/GenC2/reportdetails/")]
    public class ReportInformation
    {
        [XmlAttribute]
        public string reportName = "";

        [XmlAttribute]
        public string reportURL = "";

        [XmlAttribute]
        public int reportScope;

        [XmlAttribute]
        public string reportScopeInText = "";

        [XmlAttribute]
        public string ReportdateRange = "";

        [XmlAttribute]
        public int reportDays;

        /// <summary>
        /// Both dates stay at DateTime.MinValue until assigned, and a report saved without them
        /// reads back with that value.
        /// </summary>
        [XmlAttribute]
        public DateTime reportStartDate = DateTime.MinValue;

        [XmlAttribute]
        public DateTime reportEndDate = DateTime.MinValue;

        [XmlAttribute]
        public long reportuserId;

        [XmlAttribute]
        public string reportUserName = "";

        [XmlAttribute]
        public bool reportHasDateRange = false;

        [XmlAttribute]
        public string reportCategory = "";

        [XmlAttribute]
        public string reportADScope = "";

        [XmlAttribute]
        public string reportADUserNames = "";

        [XmlAttribute]
        public string ADServerName = "";

        [XmlAttribute]
        public string ListTemplates = "";

        [XmlAttribute]
        public bool IsLastVisitedDateNeeded = false;
    }
}
