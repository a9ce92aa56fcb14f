namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Values shared by the provisioning code.
    /// </summary>
    public static class CommonUtil
    {
        /// <summary>
        /// What a provisioned record stands for: a farm's Central Administration, or a standalone
        /// machine and its agent.
        /// </summary>
        public enum ApplicationType
        {
            CentralAdministration,
            Standalone,
            StandaloneAgent
        }
    }
}
