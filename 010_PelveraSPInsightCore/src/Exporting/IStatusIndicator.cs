namespace Pelvera.SPInsight.Core.Exporting
{
    using System.Threading;

    /// <summary>
    /// Status Indicator Interface for receiving Report Status and Error Status
    /// </summary>
    public interface IStatusIndicator
    {
        /// <summary>
        /// Report Information Message
        /// </summary>
        /// <param name="Message">Message is status info</param>
        void Message(string Message);

        /// <summary>
        /// Report Action
        /// </summary>
        /// <param name="status">report actions like writing, finishing, processing, all sheets</param>
        void Action(string status);

        /// <summary>
        /// Report progress
        /// </summary>
        /// <param name="percentageCompleted">completed percent</param>
        void OverallProgressValue(int percentageCompleted);

        /// <summary>
        /// Sets the progress true/false
        /// </summary>
        /// <param name="isVisible">flag to set the visibility</param>
        void CircularProgressAction(bool isVisible);

        /// <summary>
        /// CancellationTokenSource for cancelling the InProgress task
        /// </summary>
        /// <param name="cts">CancellationTokenSource object</param>
        void CancellationTokenSource(CancellationTokenSource cts);

        /// <summary>
        /// Closes this Dialog
        /// </summary>
        void CloseDialog();
    }
}
