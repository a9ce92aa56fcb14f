using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// The metadata of one list item of a scanned list.
    /// </summary>
    public partial class ListContentMetaData
    {
        [Key]
        public int uniqueId { get; set; }
        public string CheckSum { get; set; }
        public string ContentType { get; set; }
        public string Created { get; set; }
        public string CreatedBy { get; set; }
        public int Id { get; set; }
        public string ItemName { get; set; }
        public string ItemUrl { get; set; }
        public int JobId { get; set; }
        public Guid ListId { get; set; }
        public string ListName { get; set; }
        public string ListUrl { get; set; }
        public string MetaData { get; set; }
        public string Modified { get; set; }
        public string ModifiedBy { get; set; }
        public string webName { get; set; }
        public string webUrl { get; set; }

        public virtual List lists { get; set; }
    }
}
