using System;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// The failure of a managed operation: the exception and the message shown for it.
    /// </summary>
    public class ExceptionHandlerResult
    {
        public Exception Exception { get; set; }

        public string ExceptionMessage { get; set; }
    }
}
