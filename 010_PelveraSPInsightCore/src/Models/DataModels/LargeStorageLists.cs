using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A list found above the size limit of a storage report.
    /// </summary>
    public partial class LargeStorageLists
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string ListUrl { get; set; }
    }
}
