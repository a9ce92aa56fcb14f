/*
 * Settable properties describing one log entry: task, error text, user, timestamp, numeric node
 * type, scope and job id.
 */
using System;

namespace Pelvera.SPInsight.Core.Models
{
    public class ActivityLogModel
    {
        public string TaskName { get; set; }
        public string ErrorMessage { get; set; }
        public string UserName { get; set; }
        public DateTime DateTime { get; set; }
        public int NodeType { get; set; }        
        public string Scope { get; set; }
        public string JobId { get; set; }
    }
}
