/*
 * Entity record for one report run as shown to users. It holds the report's name, URL, user and
 * agent, publish and export paths with their visibility flags, status, type, description, remarks
 * and timing fields. The key is uniqueId.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class NotificationCenter
    {
        [Key]
        public int uniqueId { get; set; }

        public string ReportName { get; set; }

        public string ReportUrl { get; set; }

        public string ReportUserName { get; set; }

        public string PublishPath { get; set; }

        public string PublishPathVisibility { get; set; }

        public string ReportAgentName { get; set; }

        /// <summary>
        /// JobId is a string here, while report rows hold jobId as int, so matching the two needs a
        /// conversion.
        /// </summary>
        public string JobId { get; set; }

        public string NotificationType { get; set; }

        public string exportPath { get; set; }

        public string ReportStatus { get; set; }

        public string Description { get; set; }

        public string ReportType { get; set; }

        public string ViewResultVisibility { get; set; }

        /// <summary>
        /// Completion, start, end and elapsed times are all text, so any date arithmetic must parse
        /// them first.
        /// </summary>
        public string CompletedOn { get; set; }

        public string StartTime { get; set; }

        public string EndTime { get; set; }

        public string ElapsedTime { get; set; }
        public string Remarks { get; set; }
    }
}
