using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core.Models.IO;
using Pelvera.Windows.Application.Logging;
using Pelvera.SharePoint.Remoting;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// Describes one saved list view: its name, the metadata source path, and the columns it
    /// offers.
    /// </summary>
    [Serializable]
    [XmlType("ListViewInformation", Namespace = "http://schemas.pelvera.com/GenC2/Views/")]
    public class ListViewInformation
    {
        /// <summary>
        /// Creates a new instance of the ListViewInformation class with default settings.
        /// </summary>
        public ListViewInformation()
        {
            ViewName = "";
            MetadataPath = "";
            AvailableColumns = new List<MetadataColumn>();
        }

        [XmlAttribute]
        public string ViewName = "";
        [XmlAttribute]
        public string MetadataPath = "";
        [XmlElement]
        public List<MetadataColumn> AvailableColumns = new List<MetadataColumn>();        
    }

    [Serializable]
    [XmlType("MetadataColumn", Namespace = "http://schemas.pelvera.com/GenC2/ViewColumn")]
    public class MetadataColumn
    {
        public MetadataColumn()
        {
            Name = "";
            Type = "";
        }

        /// <summary>
        /// Copies only the title and type of the SharePoint field.
        /// </summary>
        public MetadataColumn(SPField field)
        {
            Name = field.Title;
            Type = field.Type;
        }

        [XmlAttribute]
        public string Name = "";

        [XmlAttribute]
        public string Type = "";

    }
}
