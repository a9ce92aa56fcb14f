using System;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// This is the contract each data tracker implements for loading and displaying changes.
    /// </summary>
    public interface ITracker : IDisposable
    {
        Task Load();
        void Dispose();
        Task TrackChanges();
    }
}
