namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// One running task in the shell's task list (MyHub updates it from the job runner's
    /// progress messages): the task, its
    /// status text and progress, and the display state of its markers. Status and Completed hold
    /// a Visibility name ("Visible"/"Collapsed") for the in-progress and completed markers.
    /// </summary>
    public class TaskStatusMonitor
    {
        public string TaskName { get; set; }
        public string TaskDescription { get; set; }
        public string StatusText { get; set; }
        /// <summary>Progress in percent, as text.</summary>
        public string ProgressValue { get; set; } = "0";
        public string TickIcon { get; set; }
        /// <summary>Foreground colour of the entry (e.g. "#2b579a").</summary>
        public string FG { get; set; }
        public string Status { get; set; } = "Collapsed";
        public string Completed { get; set; } = "Collapsed";
    }
}
