using System.Collections.Generic;
using System.Web.Configuration;
using System.Xml.Serialization;
using System.Xml;
using Pelvera.Windows.Application.Logging;
using System.IO;
using Pelvera.SPInsight.Core.Models.IO;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// The root name and namespace must stay unchanged so that files saved earlier still
    /// deserialize.
    /// </summary>
    [XmlRoot("FavoriteSettings", Namespace = "http://schemas.pelvera.com/GenC2/FavoriteSettings")]
    public class FavoriteSettings
    {
        /// <summary>
        /// Each list is written as a wrapper element that holds one child element per entry, for
        /// example &lt;SharePointUrl&gt;&lt;Url&gt;…&lt;/Url&gt;&lt;/SharePointUrl&gt;.
        /// </summary>
        [XmlArrayItem("Url")]
        [XmlArray("SharePointUrl")]
        public List<string> SharePointUrl = new List<string>();
        [XmlArrayItem("Path")]
        [XmlArray("FileSystemPath")]
        public List<string> FileSystemUrl = new List<string>();
        [XmlArrayItem("Keyword")]
        [XmlArray("SearchKeyword")]
        public List<string> SearchKeyword = new List<string>();
        /// <summary>
        /// Defaults to 100 when the element is missing from the file.
        /// </summary>
        [XmlElement]
        public int FavoritesMaxLimit = 100;
        [XmlElement]
        public bool UseFavoritesAsSuggestions;
        [XmlElement]
        public string DefaultSharePointFavorite;
        [XmlElement]
        public string DefaultFileSystemFavorite;
    }
}
