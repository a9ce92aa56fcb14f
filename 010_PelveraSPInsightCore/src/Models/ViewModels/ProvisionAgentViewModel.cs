namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// A registered agent as the desktop app's agent grid shows it: the server and port it is
    /// reached on, whether it answered the last ping, and the farm details it reported.
    /// </summary>
    public class ProvisionAgentViewModel
    {
        public string ServerName { get; set; }
        public string Port { get; set; }
        /// <summary>"Connected" or "Not Connected".</summary>
        public string status { get; set; }
        public string CentralAdminUrl { get; set; }
        public string farmId { get; set; }
        public string SharePointVersion { get; set; }
    }
}
