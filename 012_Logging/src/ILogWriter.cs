/*
 * Disposable log sink contract: the current file path, plus entry writing with or without a
 * caller-supplied id.
 */
using System;

namespace Logging 
{
    public interface 
    ILogWriter : IDisposable
    {
        string FilePath                { get; }
        void WriteEntry(string category, string message, params string[] details);
        void WriteEntry(Guid id, string category, string message, params string[] details);
    }
}
