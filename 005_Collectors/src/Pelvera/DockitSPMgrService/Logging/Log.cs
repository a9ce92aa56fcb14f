namespace Pelvera.DockitSPMgrService.Logging
{
    /// <summary>
    /// The agent's service log under the name some files use for it.
    /// </summary>
    internal static class Log
    {
        internal static void WriteLine(string moduleName, string methodName, params string[] messages)
        {
            ErrorLogHost.ErrorLogger.GetLogger().WriteError(moduleName, methodName, messages);
        }
    }
}
