/*
 * Report row for one document, giving its web, list and item details, its author and editor, and
 * its size and last modification time as typed values.
 */
using System;
using System.ComponentModel.DataAnnotations;


namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class StaleDocuments
    {
        [Key]
        public int id { get; set; }

        public string webUrl { get; set; }
        public string webTitle { get; set; }
        public string listUrl { get; set; }
        public string listTitle { get; set; }
        public string itemUrl { get; set; }
        public string itemName { get; set; }
        public string itemContentType { get; set; }
        public double size { get; set; }
        public string author { get; set; }
        public string editor { get; set; }
        /// <summary>
        /// Non-nullable DateTime, so a row built without a date holds DateTime.MinValue rather than
        /// null.
        /// </summary>
        public DateTime itemModifiedDate { get; set; }
    }
}
