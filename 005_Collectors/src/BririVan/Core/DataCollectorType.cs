using BririVan.Communication;
using System.Collections.Generic;
using System.Web;
using Microsoft.SharePoint;
using AgentCore;


namespace BririVan.Core
{
    /// <summary>
    /// Represent the data Collector type 
    /// </summary>
    public enum DataCollectorType
    {
        /// <summary>
        /// Represent the web collector
        /// </summary>
        Web,
        /// <summary>
        /// Represent the list collector
        /// </summary>
        List
    }
}
