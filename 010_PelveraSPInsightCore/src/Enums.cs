namespace Pelvera.SPInsight.Core
{
    using System;

    /// <summary>
    /// IIS Settings Delegate
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="e">Event args</param>
    public delegate void IISSettingsEventHandler(object sender, IISSettingsEventArgs e);

    /// <summary>
    /// Task Status Delegate
    /// </summary>
    public delegate void ScheduleUpdateEventHandler(object sender, ScheduleStatusEventArgs e);

    /// <summary>
    /// Task Status Delegate
    /// </summary>
    public delegate void ShowDataUpdateEventHandler(object sender, ShowDataUpdateEventArgs e);

    /// <summary>
    /// Delegate for History class
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="remarks">Event remarks</param>
    /// <param name="dataAvailableSince">Data Details</param>
    public delegate void TaskHistoryUpdate(object sender, string remarks, string dataAvailableSince);

    /// <summary>
    /// Event raised when the TaskManager wants to update its Status.
    /// </summary>
    public delegate void TaskManagerStatusUpdate(object sender, TaskRunnerStatusUpdateEventArgs e);

    /// <summary>
    /// Delegate for Cancel UI operations
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="canAllowCancel">true to enable </param>
    public delegate void TaskRunnerCancelEventHandler(object sender, bool canAllowCancel);

    /// <summary>
    /// Event raised when the TaskRunner wants to end activity.
    /// </summary>
    public delegate void TaskRunnerExitEventHandler(object sender, bool canExit);

    /// <summary>
    /// Delegate for Marquee UI operations
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="marquee">shows the marquee control if true</param>
    public delegate void TaskRunnerMarqueeEventHandler(object sender, bool marquee);

    /// <summary>
    /// Event raised when the TaskRunner wants to update the UI with Scheduled User connection. 
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="e">Event args</param>
    public delegate void TaskRunnerScheduledUserConnectionEventHandler(object sender, TaskRunnerScheduledUserConnectionEventArgs e);

    /// <summary>
    /// Event raised when the TaskRunner wants to update its Status.
    /// </summary>
    public delegate void TaskRunnerStatusUpdateEventHandler(object sender, TaskRunnerStatusUpdateEventArgs e);

    /// <summary>
    /// Represents the delegate event through which Task Transfer Size is updated. 
    /// </summary>
    /// <param name="sender">Sender object</param>
    /// <param name="e">Event args</param>
    public delegate void TaskRunnerTransferSizeEventHandler(object sender, TaskRunnerTransferSizeEventArgs e);

    /// <summary>
    /// Task state
    /// </summary>
    public enum TaskStatus
    {
        /// <summary>
        /// Task in Queue.
        /// Job is created and added to the queue.
        /// </summary>
        Added,

        /// <summary>
        /// The task started running.
        /// own by the service.
        /// </summary>
        Started,

        /// <summary>
        /// Task completed.
        /// own by the service.
        /// </summary>
        Completed,

        /// <summary>
        /// Task was cancelled in the middle.
        /// own by the service.
        /// </summary>
        Cancelled,

        /// <summary>
        /// Task terminated abruptly.
        /// own by the service.
        /// </summary>
        TerminatedAbnormally
    }
}
