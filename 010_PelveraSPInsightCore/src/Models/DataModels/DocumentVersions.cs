using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A version of a document found by the document version report.
    /// </summary>
    public partial class DocumentVersions
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public DateTime CreatedOn { get; set; }
        public string itemName { get; set; }
        public string itemUrl { get; set; }
        public int listItemVersionCount { get; set; }
        public string listTitle { get; set; }
        public string listUrl { get; set; }
        public double size { get; set; }
        public string VersionAuthor { get; set; }
        public int VersionID { get; set; }
        public DateTime VersionLastModified { get; set; }
        public string webTitle { get; set; }
        public string webUrl { get; set; }
    }
}
