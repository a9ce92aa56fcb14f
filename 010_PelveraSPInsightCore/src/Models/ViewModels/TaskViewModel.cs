namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// A saved task (snapshot or live compare) as the desktop app's task list shows it: its name,
    /// description, type tag, the SharePoint object it covers, and its last run.
    /// </summary>
    public class TaskViewModel
    {
        public string TaskName { get; set; }
        public string TaskDescription { get; set; }
        /// <summary>The task type ("T101" snapshot, "T301" live compare ...).</summary>
        public string Tag { get; set; }
        public string SharePointObject { get; set; }
        public string LastModified { get; set; }
        public string LastRunTime { get; set; }
        public string LastRunResult { get; set; }
        /// <summary>Pack path of the list icon.</summary>
        public string Image { get; set; }
    }
}
