namespace Pelvera.SPInsight.Core
{
    using Pelvera.SPInsight.Core.Communication;
    using Pelvera.SPInsight.Core.Models;

    /// <summary>
    /// Handles the running of the task
    /// </summary>
    public interface ITaskRunner
    {
        /// <summary>
        /// Gets the event source for TaskRunner Status updates 
        /// Made it as property because the explicit implimentation of 
        /// the interface's define EventHandlers normally.
        /// The Register code clashes with the background work thread.
        /// This problem will be avoided by calling the method Register in 
        /// property Getter
        /// </summary>
        TaskRunnerStatusUpdateEventSource TaskRunnerEventSource { get; }

        /// <summary>
        /// Creates Task Activity Persistance
        /// </summary>
        /// <param name="activityLogPath">path of the path</param>
        /// <returns>boolean result</returns>
        bool CreateTaskActivityPersistance(string activityLogPath);

        /// <summary>
        /// Runs the current Task
        /// </summary>
        /// <param name="taskName">name of the task</param>
        /// <param name="isScheduleRun">is schedule needed</param>
        /// <returns>RunTaskResult</returns>
        RunTaskResult RunTask(string taskName, ref bool isScheduleRun);

        /// <summary>
        /// Runs the current Task
        /// </summary>
        /// <param name="reportProperties">report properties</param>
        /// <param name="jobId">Unique Id for Job</param>
        void SendMessage(ReportProperties reportProperties, int jobId);

        /// <summary>
        /// Closes the Current Task Activity Persistance
        /// </summary>
        /// <returns>boolean result</returns>
        bool CloseTaskActivityPersistance();

        /// <summary>
        /// Cancels a Running Task
        /// </summary>
        /// <returns>boolean result</returns>
        bool CancelTask();

        /// <summary>
        /// Gets the BroadCastService Callback
        /// </summary>
        BroadcastServiceCallback Service { get; }
    }
}
