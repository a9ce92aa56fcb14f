/*
 * Entity for one provisioned site collection. It holds the URL, title, content database, quota and
 * used quota, primary admin, email and a GUID, and links to its web application.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ProvisionSiteCollection
    {
        [Key]
        public int Id { get; set; }
        public string Url { get; set; }
        public string Title { get; set; }
        /// <summary>
        /// Text id kept alongside the WebApplication navigation; nothing here forces the two to
        /// agree.
        /// </summary>
        public string WebApplicationId { get; set; }
        public string SiteCollectionContentDB { get; set; }
        public string SiteCollectionQuota { get; set; }
        public string SiteCollectionPrimaryAdmin { get; set; }
        public string SiteCollectionEmail { get; set; }
        public string SiteCollectionUsedQuota { get; set; }
        public Guid UniqueId { get; set; }
        /// <summary>
        /// Virtual so Entity Framework can lazy-load the parent web application.
        /// </summary>
        public virtual ProvisionWebApplication WebApplication { get; set; }
    }
}
