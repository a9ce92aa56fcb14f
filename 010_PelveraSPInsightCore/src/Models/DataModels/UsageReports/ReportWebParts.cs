/*
 * Defines the row shape for a web parts report. Each instance describes one web part's title,
 * name, folder, author, creation, last change and size within a web.
 */
using System;


using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.UsageReports
{
    public class ReportWebParts
    {
        [Key]
        public int id { get; set; }
        public int jobId { get; set; }
        public String webURL { get; set; }
        public String webTitle { get; set; }
        public String webPartTitle { get; set; }
        public String webPartName { get; set; }
        public String parentFolder { get; set; }
        public String author { get; set; }
        public DateTime createdDate { get; set; }
        public String lastModifiedBy { get; set; }
        public DateTime lastModifiedDate { get; set; }
        public double size { get; set; }
    }
}
