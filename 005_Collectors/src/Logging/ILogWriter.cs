/*
 * Contract for a disposable log sink that writes lines tagged with module and method, with or
 * without a caller-supplied correlation ID.
 */
using System;

namespace Logging
{
    interface ILogWriter : IDisposable
    {
        string LogFilePath { get; }

        void WriteLine(string moduleName, string methodName, params string[] messages);

        void WriteLine(Guid correlationId, string moduleName, string methodName, params string[] messages);
    }
}
