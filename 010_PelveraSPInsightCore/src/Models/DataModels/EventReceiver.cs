using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// An event receiver registered on a scanned list.
    /// </summary>
    public partial class EventReceiver
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string ContextItemUrl { get; set; }
        public string Credential { get; set; }
        public string Data { get; set; }
        public string Filter { get; set; }
        public string HostType { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public string Synchronization { get; set; }
        public string Type { get; set; }
        public string Url { get; set; }

        public virtual List List { get; set; }
    }
}
