namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// TaskManager Interface
    /// </summary>
    public interface ITaskManager
    {
        /// <summary>
        /// Task to be copied
        /// </summary>
        /// <param name="sourceTaskName">Source task</param>
        /// <param name="destinationTaskName">Destination task</param>
        /// <param name="userName">UserName of the UserAccount</param>
        /// <param name="password">Password of the UserAccount</param>
        /// <returns>True for successfull cpoy</returns>
        bool CopyTask(string sourceTaskName, string destinationTaskName, string userName, string password);
    }
}
