using System;
using System.Collections;
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;

namespace ErrorLogHost
{
    /// <summary>
    /// The agent's service log. The callers reach it under several accessor and method names;
    /// every one of them writes an entry to the framework's active error log writer.
    /// </summary>
    internal sealed partial class ErrorLogger
    {
        private static readonly ErrorLogger instance = new ErrorLogger();

        /// <summary>
        /// Opens the service log in the given folder, named after the product, with the given
        /// header lines.
        /// </summary>
        internal static void OpenServiceLog(string path, string name, IDictionary<string, string> logHeaders)
        {
            IErrorLogWriter writer = ErrorLog.CreateErrorLogWriter(LogFileType.Txt);
            writer.ProductName = name;
            ArrayList headers = new ArrayList();
            foreach (KeyValuePair<string, string> header in logHeaders)
            {
                headers.Add(new LogHeader(header.Key, header.Value));
            }
            writer.LogHeaders = headers;
            writer.ErrorLogPath = path;
        }

        internal static ErrorLogger Current() { return instance; }
        internal static ErrorLogger GetInstance() { return instance; }
        internal static ErrorLogger GetLogger() { return instance; }
        internal static ErrorLogger getLogger() { return instance; }
        internal static ErrorLogger GetForExecution() { return instance; }
        internal static ErrorLogger DebugLogger() { return instance; }
        internal static ErrorLogger GetLogInstance() { return instance; }
        internal static ErrorLogger Instance() { return instance; }
        internal static ErrorLogger Logger() { return instance; }
        internal static ErrorLogger GetManager() { return instance; }
        internal static ErrorLogger GetLoggerInstance() { return instance; }

        internal void WriteEntry(string moduleName, string methodName, params string[] messages) { ErrorLog.ActiveErrorLogWriter.WriteToLog(moduleName, methodName, messages); }
        internal void Log(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void LogError(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void LogMessage(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void LogException(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void LogMessageEvent(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void WriteError(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void Error(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void WriteErrorLogFile(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void WriteErrorLog(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void TraceException(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void WriteTraceLog(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void Trace(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void SendError(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void CreateLogFile(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void WriteLog(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
        internal void OnWriteLog(string moduleName, string methodName, params string[] messages) { WriteEntry(moduleName, methodName, messages); }
    }

    /// <summary>
    /// A job's activity log: a log file of its own in the given folder, written by the agent's
    /// own file log writer, which the request manager hands back to the client when the job ends.
    /// </summary>
    internal partial class LogWriter : IErrorLogWriter, IDisposable
    {
        private readonly Logging.FileLogWriter writer;

        internal LogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            ProductName = name;
            ErrorLogPath = path;
            writer = new Logging.FileLogWriter(path, name, logHeaders);
        }

        public string ProductName { get; set; }
        public string ProductLongName { get; set; }
        public string ProductVersion { get; set; }
        public string GatewaySignalName { get; set; }
        public bool EnableSignaling { get; set; }
        public string ErrorLogPath { get; set; }
        public ArrayList LogHeaders { get; set; }
        public LogFileType LogFileType { get { return LogFileType.ProductJobLog; } }
        public string ErrorLogFile { get { return writer.LogFilePath; } }

        public void WriteToLog(string moduleName, string methodName, params object[] messages)
        {
            writer.WriteLine(moduleName, methodName, Array.ConvertAll(messages ?? new object[0], m => Convert.ToString(m)));
        }

        public void Dispose() { writer.Dispose(); }

        internal void WriteEntry(string moduleName, string methodName, params string[] messages) { writer.WriteLine(moduleName, methodName, messages); }

        internal string FileName() { return ErrorLogFile; }

        internal string GetFileName() { return ErrorLogFile; }

        internal string GetFilePath() { return ErrorLogFile; }

        internal string ToFile() { return ErrorLogFile; }

        internal string StreamSavePath() { return ErrorLogFile; }

        /// <summary>Ends the activity log and gives the path of its file, to be sent to the client.</summary>
        internal string SaveActLogAsCsv() { return ErrorLogFile; }
    }
}
