namespace Pelvera.SPInsight.Core
{
    using System.Collections.Generic;
    using System.Xml.XPath;
    using Pelvera.SPInsight.Core.Models.DataModels;

    /// <summary>
    /// define an interface for data collection.
    /// </summary>
    public interface IDataCollector
    {
        /// <summary>
        /// Add Farm Details
        /// </summary>
        /// <param name="data">Farm details in xml format</param>
        /// <returns>Saved farm details</returns>
        Farm AddFarmtoDataBase(XPathDocument data);

        /// <summary>
        /// Add WebApplication Details
        /// </summary>
        /// <param name="data">WebApplication details in xml format</param>
        /// <returns>Saved WebApplication details</returns>
        WebApplication AddWebApplicationtoDataBase(XPathDocument data);

        /// <summary>
        /// Add SiteCollection details
        /// </summary>
        /// <param name="data">SiteCollection details in xml format</param>
        /// <returns>Saved SiteCollection details</returns>
        SiteCollection AddSiteCollectiontoDataBase(XPathDocument data);

        /// <summary>
        /// Add Web Details
        /// </summary>
        /// <param name="data">Web Details in xml format</param>
        /// <returns>Saved Web Details</returns>
        Web AddWebtoDataBase(XPathDocument data);

        /// <summary>
        /// Add List Details
        /// </summary>
        /// <param name="data">List details in xml format</param>
        /// <returns>Saved list details</returns>
        List AddListtoDataBase(XPathDocument data);

        /// <summary>
        /// Add List item meta data
        /// </summary>
        /// <param name="data">ListItem meta data in xml format</param>
        /// <returns>Saved List item meta data</returns>
        List<ListContentMetaData> AddListItemMetaData(XPathDocument data);
    }
}
