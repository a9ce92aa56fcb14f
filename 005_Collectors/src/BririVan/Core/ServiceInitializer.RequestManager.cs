namespace BririVan.Core
{
    public sealed partial class ServiceInitializer
    {
        /// <summary>
        /// The request manager of the running service; its folder watcher answers the requests
        /// dropped into the trigger folder.
        /// </summary>
        private static AgentCore.ReportRequestManager requestManager;
    }
}
