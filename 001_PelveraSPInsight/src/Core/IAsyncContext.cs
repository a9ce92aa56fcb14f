using System.Threading;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Lets work be posted back to a captured SynchronizationContext; AsyncPost queues the callback
    /// there instead of running it on the caller's thread.
    /// </summary>
    public interface IAsyncContext
    {
        //
        // Summary:
        //     Gets the current asynchronization context.
        SynchronizationContext AsynchronizationContext { get; }
        //
        // Summary:
        //     Gets a value that indicates whether the request is synchronized with the underlying
        //     task or operations.
        bool IsAsyncCreatorThread { get; }

        //
        // Summary:
        //     Invokes the callback  method asynchronously on the current synchronization
        //     context with no state information.
        //
        // Parameters:
        //   state:
        //     Passes the state information to the task or operation.
        //
        //   callback:
        //     The delegate to invoke asynchronously.
        void AsyncPost(SendOrPostCallback callback, object state);
    }
}
