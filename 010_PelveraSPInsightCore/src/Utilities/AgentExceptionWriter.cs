namespace Pelvera.SPInsight.Utilities
{
    using System;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Writes the exceptions that escape a task run (the agent's task threads included) to the
    /// product's error log. Creating one is enough; the process keeps a single subscription.
    /// </summary>
    public class AgentExceptionWriter
    {
        private static bool attached;
        private static readonly object syncRoot = new object();

        public AgentExceptionWriter()
        {
            lock (syncRoot)
            {
                if (!attached)
                {
                    AppDomain.CurrentDomain.UnhandledException += OnUnhandledException;
                    attached = true;
                }
            }
        }

        private static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Exception ex = e.ExceptionObject as Exception;
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AgentExceptionWriter", "UnhandledException", ex != null ? ex.ToString() : Convert.ToString(e.ExceptionObject));
        }
    }
}
