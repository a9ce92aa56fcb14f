/*
 * Entity record for one web part, holding its site URL, job id, name, character set, type, author
 * and timestamps. The timestamps are kept as text, the key is uniqueId, and each record links to a
 * related list.
 */
using System.Collections.Generic;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ListWebPart
    {
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public int JobId { get; set; }
        public string WebPartName { get; set; }
        public string CharSetName { get; set; }
        public string TimeCreated { get; set; }
        public string TimeLastModified { get; set; }
        public string WebPartType { get; set; }
        public string Author { get; set; }

        /// <summary>
        /// Declared virtual so Entity Framework can lazy-load the related list on first access.
        /// </summary>
        public virtual List list { get; set; }
    }
}
