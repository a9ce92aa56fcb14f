/*
 * Writes tab-separated log lines to a text file and rolls over to a new file once about 25 MB of
 * characters have been written. The constructor opens the first file and writes its header lines.
 * Each WriteLine call takes the lock, formats one line through the shared StringBuilder, flushes
 * it and then checks the size, closing the file and creating a new one when the limit is reached.
 * After Dispose the stream writer is null, so later WriteLine calls write nothing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Logging
{
    /// <summary>
    /// Class specifically designed to write log into text file
    /// </summary>
    class FileLogWriter : ILogWriter
    {
        string filePath;
        string fileName;
        string extFileName;
        string logFilePath;
        IDictionary<string, string> logHeaderCollection;
        object _lock = new object();
        /// <summary>
        /// Static, so file numbers keep rising across every instance in the process;
        /// Interlocked.Increment gives each concurrent call a distinct number.
        /// </summary>
        static int logCount;

        FileStream logFileStream;
        StreamWriter logStreamWriter;

        /// <summary>
        /// 25 × 1,048,576 = 26,214,400.
        /// </summary>
        const long maxByteCount = 25 * 1048576; //Max size of the log file is 25 MB

        /// <summary>
        /// Counts the characters of each formatted line, not encoded bytes, and leaves out the line
        /// terminator.
        /// </summary>
        long byteCount;
        StringBuilder sbLog;

        internal FileLogWriter(string filePath, string fileName, IDictionary<string, string> logHeaderCollection)
        {
            this.filePath = filePath;
            this.fileName = fileName;
            this.logHeaderCollection = logHeaderCollection;

            sbLog = new StringBuilder(1024);

            //Create new log file
            CreateLogFile();
        }

        #region ILogWriter Members

        public string LogFilePath
        {
            get { return logFilePath; }
        }

        /// <summary>
        /// Each call gets a fresh correlation ID, and the messages are joined with tabs.
        /// </summary>
        public void WriteLine(string moduleName, string methodName, params string[] messages)
        {
            lock (_lock)
            {    
                if (logStreamWriter != null)
                {
                    LogIt(Guid.NewGuid(), moduleName, methodName, string.Join("\t", messages));
                }
            }
        }

        public void WriteLine(Guid correlationId, string moduleName, string methodName, params string[] messages)
        {
            lock (_lock)
            {
                if (logStreamWriter != null)
                {
                    LogIt(correlationId, moduleName, methodName, string.Join("\t", messages));
                }
            }
        }

        public void Dispose()
        {
            lock (_lock)
            {
                CloseLogFile();
            }
        }

        private void CreateLogFile()
        {
            // Millisecond timestamp and the number of the log in this run, so that requests that
            // start together each get a log of their own.
            extFileName = DateTime.Now.ToString("yyyyMMddTHHmmssfff") + "_" + System.Threading.Interlocked.Increment(ref logCount);

            // The path has the form filePath\fileName_timestamp_n.txt, where n is the process-wide
            // counter.
            logFilePath = string.Format("{0}\\{1}_{2}.txt", filePath, fileName, extFileName);

            // Rotation reaches here only after CloseLogFile has set the stream to null; if the
            // name already exists, the writer is closed and the constructor, or the WriteLine that
            // triggered rotation, throws.
            if (logFileStream == null && !File.Exists(logFilePath))
            {
                logFileStream = new FileStream(logFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.Read);
                logStreamWriter = new StreamWriter(logFileStream);

                byteCount = 0L;

                WriteLogHeaders();
            }
            else
            {
                CloseLogFile();

                throw new ApplicationException("Unable to proceed with log file opening");
            }
        }

        private void WriteLogHeaders()
        {
            {
                if (logStreamWriter != null)
                {
                    foreach (KeyValuePair<string, string> logHeader in logHeaderCollection)
                    {
                        // Each header becomes a line of '#', the key, a space, a tab and the
                        // value, and a blank line ends the header block.
                        logStreamWriter.WriteLine(string.Format("#{0} \t{1}", logHeader.Key, logHeader.Value));
                    }
                    logStreamWriter.WriteLine("");
                    logStreamWriter.Flush();
                }
            }
        }

        private void CloseLogFile()
        {
            if (logStreamWriter != null)
            {
                logStreamWriter.Close();
                logStreamWriter.Dispose();
                logStreamWriter = null;
            }

            if (logFileStream != null)
            {
                logFileStream.Close();
                logFileStream.Dispose();
                logFileStream = null;
            }
        }

        private void LogIt(Guid correlationId, string moduleName, string methodName, string message)
        {
            // Line layout: timestamp to the second, correlation ID, module, method and message,
            // separated by tabs.
            sbLog.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}\t{1}\t{2}\t{3}\t{4}", DateTime.Now, correlationId.ToString(), moduleName, methodName, message);

            int messageLength = sbLog.Length;

            byteCount += messageLength;

            logStreamWriter.WriteLine(sbLog.ToString());

            logStreamWriter.Flush();

            // Clearing the shared builder works only because every caller holds _lock.
            sbLog.Remove(0, messageLength);

            TuneLogFile();
        }

        private void TuneLogFile()
        {
            // The check runs after writing, so the line that crosses 26,214,400 characters stays
            // in the old file and the next line goes to a new file with fresh headers.
            if (byteCount >= maxByteCount)
            {
                CloseLogFile();

                CreateLogFile();
            }
        }

        #endregion
    }
}
