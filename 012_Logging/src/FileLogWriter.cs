/*
 * Writes tab-separated log entries to a text file named from a prefix and the local time, and
 * starts each file with '#'-prefixed header lines. The constructor opens the first file. Each
 * write takes one lock, formats a line into a reused buffer, flushes it, and adds its character
 * count to a running total. When that total reaches the size limit, the file is closed and a new
 * one with a fresh timestamp and the same header is opened.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace Logging 
{
    public class 
    FileLogWriter : ILogWriter
    {
        public 
        FileLogWriter(
            string directory, string filePrefix, IDictionary<string, string> headerEntries)
        {
            this.directory = directory;
            this.filePrefix = filePrefix;
            this.headerEntries = headerEntries;
            // The buffer is reused for every entry, and WriteLine empties it after each write, so
            // it holds at most one formatted line.
            buffer = new StringBuilder(1024);
            // The first file is opened during construction, so an existing or uncreatable path
            // surfaces as an exception from the constructor.
            OpenFile();
        }

        public 
        string
        CurrentFilePath
        {
            get
            {
                return currentFilePath;
            }
        }

        string ILogWriter.FilePath
        {
            get
            {
                return CurrentFilePath;
            }
        }

        public 
        void
        WriteEntry(
            string category, 
            string message, 
            params string [] details)
        {
            // Entries are dropped silently once Dispose has set the writer to null. The lock also
            // keeps one entry's formatting, flushing and rollover from interleaving with
            // another's.
            lock (syncRoot) {
                if (
                    streamWriter != null)
                {
                    // A new random id is made for each entry. Details are joined with tabs, so
                    // passing no details leaves the last column empty.
                    WriteLine(
                        System.Guid.NewGuid(),
                        category,
                        message,
                        string.Join("\t", details));
                }
            }        
        }

        public 
        void
        WriteEntry(
            System.Guid id, 
            string category, 
            string message, 
            params string [] details)
        {
            lock (syncRoot) {
                if (
                    streamWriter != null)
                {
                    WriteLine(
                        id,
                        category,
                        message,
                        string.Join("\t", details));
                }
            }
        }

        public 
        void Dispose()
        {
            lock (syncRoot) {
                CloseFile();
            }
        }

        private 
        void OpenFile()
        {
            // Local time at second resolution, so two files opened within the same second get the
            // same name.
            timestamp = System.DateTime.Now.ToString(
                "yyyyMMddTHHmmss");

            // For example, prefix app gives directory\app_<timestamp>.txt, always with a backslash
            // separator.
            currentFilePath = string.Format(
                "{0}\\{1}_{2}.txt", directory, 
                filePrefix, 
                timestamp);

            // CreateNew would also fail on an existing file. This check instead closes anything
            // open and throws the exception below, both for an existing file and for a stream that
            // is still open.
            if (
                fileStream == null && 
                !File.Exists(
                    currentFilePath))
            {
                fileStream = new FileStream(
                    currentFilePath, 
                    System.IO.FileMode.CreateNew, 
                    System.IO.FileAccess.Write,
                    System.IO.FileShare.Read);

                streamWriter = new StreamWriter(fileStream);

                // The counter restarts for each file, and header lines are not counted.
                bytesWritten = 0L;

                WriteHeader();
            }
            else
            {
                CloseFile();

                throw new ApplicationException(
                    "Unable to proceed with log file opening");
            }
        }

        private 
        void WriteHeader()
        {
            if (
                streamWriter != null)
            {
                foreach (var v in headerEntries)
                {
                    // Each pair becomes a line such as #key \tvalue, and a blank line then
                    // separates the header from the entries.
                    streamWriter.WriteLine(
                        string.Format(
                            "#{0} \t{1}",        
                            v.Key,
                            v.Value));
                }

                streamWriter.WriteLine("");
                streamWriter.Flush();
            }
        }

        private 
        void CloseFile()
        {
            if (
                streamWriter != null)
            {
                // The writer is closed before the stream it wraps. Nulling both means a repeated
                // call does nothing.
                streamWriter.Close();
                streamWriter.Dispose();
                streamWriter = null;
            }

            if (
                fileStream != null)
            {
                fileStream.Close();
                fileStream.Dispose();
                fileStream = null;
            }
        }

        private 
        void WriteLine(
            System.Guid id, 
            string category, 
            string message, 
            string details)
        {
            // Columns are local time, id, category, message and the joined details, all separated
            // by tabs.
            buffer.AppendFormat(
                "{0:yyyy-MM-dd HH:mm:ss}\t{1}\t{2}\t{3}\t{4}",
                System.DateTime.Now,
                id.ToString(),
                category,
                message,
                details);

            // The length is read before the buffer is cleared. It counts the characters of the
            // line, not encoded bytes, and excludes the newline.
            int
                length = buffer.Length;

            bytesWritten += length;

            streamWriter.WriteLine(
                buffer.ToString());

            // Flushing every entry keeps the file current for readers, which FileShare.Read allows
            // while it is open.
            streamWriter.Flush();

            buffer.Remove(0, length);

            RollOverIfNeeded();
        }

        private 
        void RollOverIfNeeded()
        {            
            // The check runs after writing, so a file can pass the limit by up to the last entry's
            // length.
            if(
                bytesWritten >= maxFileSize)
            {
                CloseFile();
                OpenFile();
            }
        }


        private object syncRoot = new object();
        private string directory;
        private string filePrefix;
        private string timestamp;
        private string currentFilePath;
        private IDictionary<string, string> headerEntries;
        private System.IO.FileStream fileStream;
        private System.IO.StreamWriter streamWriter;
        /// <summary>
        /// Rollover threshold, compared with the running character total in bytesWritten.
        /// </summary>
        private long maxFileSize = 26214400L;
        private long bytesWritten;
        private StringBuilder buffer;
    }
}
