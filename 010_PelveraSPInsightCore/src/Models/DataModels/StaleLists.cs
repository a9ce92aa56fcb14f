/*
 * Report row for one list, with its web, URL, name and creator, its size as a double and its last
 * modification time as a non-nullable DateTime.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
   public class StaleLists
    {
        [Key]
       public int id { get; set; }

       public string WebUrl { get; set; }
       public string WebTitle { get; set; }
       public string ListUrl { get; set; }
       public string ListName { get; set; }

       public double Size { get; set; }
       public string CreatedBy { get; set; }
       public DateTime LastModifiedDate { get; set; }
    }
}
