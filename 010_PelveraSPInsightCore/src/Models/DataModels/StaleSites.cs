/*
 * Report row for one web, giving its URL, title, size and creator, with both creation and last
 * modification times as non-nullable dates.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class StaleSites
    {
        [Key]
        public int id { get; set; }

        public string WebUrl { get; set; }
        public string WebTitle { get; set; }

        public double Size { get; set; }
       
        public DateTime CreatedDate { get; set; }

        public string CreatedBy { get; set; }
        public DateTime LastModifiedDate { get; set; }


    }
}
