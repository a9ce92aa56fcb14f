/*
 * Declares plain data carriers for sites, subsites, lists, IIS, directory and audit settings, a
 * connection context and favourite web applications. None of them raise change notifications, so a
 * bound view will not refresh when their values change after binding. ContextInfo exposes several
 * values under two names that share one backing member.
 */
using System;

namespace Pelvera.SPInsight.Core
{
    public class SiteDetails
    {
        public string Title { get; set; }
        public string Url { get; set; }
        public string UserName { get; set; }
        public string Authentication { get; set; }
    }

    public class SubSiteDetails
    {
        public string Title { get; set; }
        public string Url { get; set; }
        public string Image { get; set; }
    }

    /// <summary>
    /// Id is a Guid and ItemId an int. ItemsCount is numeric while ModifiedDate stays text, so
    /// dates are not parsed here.
    /// </summary>
    public class ListandLibDetails
    {
        public string Title { get; set; }
        public string Image { get; set; }
        public Guid Id { get; set; }

        public int ItemId { get; set; }
        public string Description { get; set; }
        public string ModifiedDate { get; set; }
        public int ItemsCount { get; set; }
        public string Type { get; set; }
    }

    public class IISSettingInfo
    {
        public string frontEndServer { get; set; }

        public string IISPath { get; set; }

        public string serverName { get; set; }
    }

    public class ADSettingInfo
    {
        public string directoryServer { get; set; }

        public string connectType { get; set; }

        public string userName { get; set; }
    }

    public class AuditSettingsInfo
    {
        public string Url { get; set; }
    }

    /// <summary>
    /// Mixes lower-case and capitalised property names. The capitalised aliases below read and
    /// write the lower-case ones.
    /// </summary>
    public class ContextInfo
    {
        public string webUrl { get; set; }

        public string webTitle { get; set; }

        /// <summary>
        /// Authentication is an int here, whereas SiteDetails keeps its Authentication as a string.
        /// </summary>
        public int authentication { get; set; }

        public string userName { get; set; }

        public string image { get; set; }

        public string Color { get; set; }

        public string agentName { get; set; }

        public string Visibility { get; set; }

        public int WebApplicationId { get; set; }

        public Guid WebApplicationUniqueId { get; set; }

        public string portNumber { get; set; }

        /// <summary>The agent name (agentName), as the provisioning code names it.</summary>
        public string AgentName { get { return agentName; } set { agentName = value; } }

        /// <summary>The url (webUrl); for a provisioned farm, the farm's name.</summary>
        public string Url { get { return webUrl; } set { webUrl = value; } }

        /// <summary>
        /// Alias of userName: setting Username changes userName, and reading either returns the
        /// same value.
        /// </summary>
        public string Username { get { return userName; } set { userName = value; } }

        public string Password { get; set; }

        /// <summary>The ProvisionAgents row of the agent.</summary>
        public int AgentID { get; set; }

        public string FarmName { get; set; }

        /// <summary>The server the agent runs on.</summary>
        public string MachineName { get; set; }

        /// <summary>
        /// IsLocalMachine defaults to false and is not derived from MachineName here.
        /// </summary>
        public bool IsLocalMachine { get; set; }

        public string AgentImage { get; set; }

        /// <summary>The process of the farm in memory, when one is known.</summary>
        public int? MemoryProcessId { get; set; }
    }


    /// <summary>
    /// The counts, upload size and quota are strings, so any sorting or arithmetic on them must
    /// parse them first.
    /// </summary>
    public class favoriteWebApplicationInfo
    {
        public string Title { get; set; }
        public Guid UniqueId { get; set; }
        public string TotalSiteCollectionCount { get; set; }
        public string TotalContentDBCount { get; set; }
        public string MaximumUploadFileSize { get; set; }
        public string Quota { get; set; }
        public string Color { get; set; }
        public string image { get; set; }
    }
}
