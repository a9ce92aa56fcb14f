// Stands in for the maker's error log writer behind Pelvera.Windows.Application.Logging.IErrorLogWriter.
// The writing itself is handed to the Logging library's FileLogWriter: writers on the same folder and
// product share one FileLogWriter (and so one file).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Logging;

namespace Pelvera.Windows.Application.Logging
{
    public partial class ErrorLogWriter : IErrorLogWriter, IDisposable
    {
        private sealed class SharedFile
        {
            public string Key;
            public FileLogWriter Writer;
            public int Users;
        }

        private static readonly object poolLock = new object();
        private static readonly Dictionary<string, SharedFile> openFiles = new Dictionary<string, SharedFile>(StringComparer.OrdinalIgnoreCase);

        private readonly object syncRoot = new object();
        private SharedFile currentFile;
        private string errorLogPath;

        public ErrorLogWriter(LogFileType logFileType)
        {
            LogFileType = logFileType;
        }

        /// <summary>Folder used when no ErrorLogPath was set before the first entry.</summary>
        public static string DefaultErrorLogPath
        {
            get
            {
                string root = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                if (string.IsNullOrEmpty(root))
                {
                    root = Path.GetTempPath();
                }
                return Path.Combine(Path.Combine(root, "Pelvera"), "Log");
            }
        }

        public LogFileType LogFileType { get; private set; }

        public string ProductName { get; set; }

        public string ProductLongName { get; set; }

        public string ProductVersion { get; set; }

        public string GatewaySignalName { get; set; }

        public bool EnableSignaling { get; set; }

        public ArrayList LogHeaders { get; set; }

        public string ErrorLogPath
        {
            get
            {
                return errorLogPath ?? DefaultErrorLogPath;
            }
            set
            {
                lock (syncRoot)
                {
                    errorLogPath = value;
                    OpenFile();
                }
            }
        }

        public string ErrorLogFile
        {
            get
            {
                lock (syncRoot)
                {
                    return currentFile != null ? currentFile.Writer.CurrentFilePath : null;
                }
            }
        }

        public void WriteToLog(string moduleName, string methodName, params object[] messages)
        {
            string[] details = ToDetails(messages);
            lock (syncRoot)
            {
                try
                {
                    if (currentFile == null)
                    {
                        OpenFile();
                    }
                    currentFile.Writer.WriteEntry(moduleName ?? string.Empty, methodName ?? string.Empty, details);
                }
                catch (Exception)
                {
                    // A log entry that cannot be written must not break the caller.
                }
            }
        }

        public void Dispose()
        {
            lock (syncRoot)
            {
                Release(currentFile);
                currentFile = null;
            }
        }

        private static string[] ToDetails(object[] messages)
        {
            if (messages == null)
            {
                return new string[0];
            }

            string[] details = new string[messages.Length];
            for (int i = 0; i < messages.Length; i++)
            {
                object message = messages[i];
                Exception exception = message as Exception;
                details[i] = exception != null ? exception.ToString() : Convert.ToString(message);
                if (details[i] == null)
                {
                    details[i] = string.Empty;
                }
            }
            return details;
        }

        /// <summary>Opens (or joins) the file for the current folder and product; the caller holds syncRoot.</summary>
        private void OpenFile()
        {
            string directory = ErrorLogPath;
            string prefix = FilePrefix();

            try
            {
                Directory.CreateDirectory(directory);
            }
            catch (Exception ex)
            {
                throw new FileOpenFailedException("Unable to create the log folder " + directory + ": " + ex.Message, ex);
            }

            IDictionary<string, string> headers;
            try
            {
                headers = BuildHeaders();
            }
            catch (Exception ex)
            {
                throw new HeaderCheckingFailedException(ex.Message, ex);
            }

            string key = Path.GetFullPath(directory) + "|" + prefix;
            SharedFile file;
            lock (poolLock)
            {
                if (!openFiles.TryGetValue(key, out file))
                {
                    try
                    {
                        file = new SharedFile { Key = key, Writer = new FileLogWriter(directory, prefix, headers) };
                    }
                    catch (Exception ex)
                    {
                        throw new FileOpenFailedException(ex.Message, ex);
                    }
                    openFiles.Add(key, file);
                }
                file.Users++;
            }

            if (!ReferenceEquals(file, currentFile))
            {
                Release(currentFile);
                currentFile = file;
            }
            else
            {
                Release(file);
            }
        }

        private static void Release(SharedFile file)
        {
            if (file == null)
            {
                return;
            }

            lock (poolLock)
            {
                file.Users--;
                if (file.Users <= 0)
                {
                    openFiles.Remove(file.Key);
                    file.Writer.Dispose();
                }
            }
        }

        private string FilePrefix()
        {
            string prefix = string.IsNullOrEmpty(ProductName) ? "ErrorLog" : ProductName;
            foreach (char c in Path.GetInvalidFileNameChars())
            {
                prefix = prefix.Replace(c, '_');
            }
            return prefix.Replace('\\', '_').Replace('/', '_');
        }

        private IDictionary<string, string> BuildHeaders()
        {
            Dictionary<string, string> headers = new Dictionary<string, string>();
            headers["Product"] = ProductName ?? string.Empty;
            headers["Product Name"] = ProductLongName ?? string.Empty;
            headers["Version"] = ProductVersion ?? string.Empty;
            headers["Log Type"] = LogFileType.ToString();
            headers["Machine"] = Environment.MachineName;
            headers["User"] = Environment.UserName;
            if (LogHeaders != null)
            {
                foreach (object item in LogHeaders)
                {
                    LogHeader header = item as LogHeader;
                    if (header != null)
                    {
                        headers[header.Name ?? string.Empty] = header.Value ?? string.Empty;
                    }
                    else if (item is DictionaryEntry)
                    {
                        DictionaryEntry entry = (DictionaryEntry)item;
                        headers[Convert.ToString(entry.Key)] = Convert.ToString(entry.Value);
                    }
                    else if (item != null)
                    {
                        headers[item.ToString()] = string.Empty;
                    }
                }
            }
            return headers;
        }
    }
}
