/*
 * One change recorded against a list, naming its content type and group, the actor and jobId; its
 * time field is performed_On, not occurred as in the sibling rows.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.AuditReports
{
    public class ReportAuditProfileChanged
    {
        [Key]
        public int Id { get; set; }
        public string List_URL { get; set; }
        public string list_Name { get; set; }
        public string content_Type_Name { get; set; }
        public string group_Name { get; set; }
        public DateTime performed_On { get; set; }
        public string performed_By { get; set; }
        public int jobId { get; set; }
    }
}
