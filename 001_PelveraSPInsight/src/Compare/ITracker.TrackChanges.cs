/*
 * Contract for a disposable object whose TrackChanges runs asynchronously and returns a Task for
 * the caller to await.
 */
using System;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    public interface ITracker :IDisposable
    {
        Task TrackChanges();
    }
}
