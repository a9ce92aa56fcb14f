// Stands in for the maker's Pelvera.Windows.Application.Logging exceptions raised while a log file is opened.
using System;

namespace Pelvera.Windows.Application.Logging
{
    /// <summary>The log file could not be opened (folder not creatable, name taken...).</summary>
    [Serializable]
    public partial class FileOpenFailedException : Exception
    {
        public FileOpenFailedException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }

    /// <summary>The header details of the log file could not be gathered.</summary>
    [Serializable]
    public partial class HeaderCheckingFailedException : Exception
    {
        public HeaderCheckingFailedException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
