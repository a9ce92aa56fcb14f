using System;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// This is the mark each data tracker carries; each loads and tracks its changes through its own Load/TrackChanges forms.
    /// </summary>
    public interface ITracker : IDisposable
    {
        void Dispose();
    }
}
