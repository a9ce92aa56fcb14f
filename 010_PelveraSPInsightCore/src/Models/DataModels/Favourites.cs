using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A URL the user keeps as a favourite.
    /// </summary>
    public partial class Favourites
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string Url { get; set; }
    }
}
