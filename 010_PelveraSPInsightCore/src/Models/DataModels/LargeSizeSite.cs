using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A site found above the size limit of a storage report.
    /// </summary>
    public partial class LargeSizeSite
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string SiteUrl { get; set; }
    }
}
