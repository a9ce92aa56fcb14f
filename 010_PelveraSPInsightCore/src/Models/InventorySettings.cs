using System;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// A plain data holder for one inventory task record. It has no XML attributes, so default
    /// serialization names apply.
    /// </summary>
    public class InventorySettings
    {
        public int UniqueId { get; set; }
        public string TaskName { get; set; }
        public DateTime TaskStarted { get; set; }
        /// <summary>
        /// The end time and elapsed time are kept as text, while the start time is a DateTime.
        /// </summary>
        public string TaskEnded { get; set; }
        public string TaskElapsed { get; set; }
        public int Scope { get; set; }
        public string Remarks { get; set; }
        public string JobType { get; set; }
        public int Version { get; set; }
        public string NodeText { get; set; }
        public string Settings { get; set; }
        /// <summary>The UniqueId of the primary job of the compare this record takes part in.</summary>
        public int PrimaryJobId { get; set; }
    }
}
