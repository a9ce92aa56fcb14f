/*
 * Records one site page with its URLs, author, creation and modification details. It identifies
 * its site, web and web application by string ids and links to a WebApplication entity.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
   public class SitePage
    {
       [Key]
       public int uniqueId { get; set; }
       public string SiteCollectionUrl { get; set; }
       public Int32 JobId { get; set; }
       public string Id { get; set; }
       public string SiteId { get; set; }
       public string SitePageTitle { get; set; }
       public string SitePageUrl { get; set; }
       public string Author { get; set; }
       /// <summary>
       /// CreatedOn, LastModified and Size are strings, so date ranges and size totals need parsing
       /// first; text order does not in general match date or numeric order.
       /// </summary>
       public string CreatedOn { get; set; }
       public string LastModified { get; set; }
       public string WebId { get; set; }
       public string Size { get; set; }
       public string WebApplicationID { get; set; }
       public string WebApplicationName { get; set; }
       public string ServerRelativeUrl { get; set; }
       public virtual WebApplication webapplication { get; set; }
    }
}
