using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A form (new, edit, display) of a scanned list.
    /// </summary>
    public partial class ListForm
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string Id { get; set; }
        public string MobileUrl { get; set; }
        public string ServerRelativeUrl { get; set; }
        public string TemplateName { get; set; }
        public string Type { get; set; }
        public string Url { get; set; }

        public virtual List List { get; set; }
    }
}
