namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// One run of a task (snapshot or compare) as the activity and history lists show it: the
    /// task, its type, when it ran and how long it took, its result, and its history file (Tag).
    /// </summary>
    public class SnapShotViewModel
    {
        public string TaskName { get; set; }
        public string TaskType { get; set; }
        public string JobId { get; set; }
        public string URL { get; set; }
        public string SharePointObject { get; set; }
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        public string ElapsedTime { get; set; }
        public string Status { get; set; }
        /// <summary>The path of the run's history file.</summary>
        public string Tag { get; set; }
        /// <summary>Pack path of the list icon.</summary>
        public string Image { get; set; }
    }
}
