/*
 * Entity for a provisioned web application. It holds the title, GUID, counts and limits kept as
 * text, and a favorite flag, and it sits between its farm and its site collections.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ProvisionWebApplication
    {
        [Key]
        public int Id { get; set; }
        public string Title { get; set; }
        public Guid UniqueId { get; set; }
        /// <summary>
        /// Counts, upload size and quota are strings, so numeric sorting needs parsing.
        /// </summary>
        public string TotalSiteCollectionCount { get; set; }
        public string TotalContentDBCount { get; set; }
        public string MaximumUploadFileSize { get; set; }
        public string Quota { get; set; }
        public bool IsFavorite { get; set; }
        public virtual ProvisionFarm Farm { get; set; }
        /// <summary>
        /// Virtual collection, lazy-loaded; the inverse of ProvisionSiteCollection.WebApplication.
        /// </summary>
        public virtual List<ProvisionSiteCollection> ProvisionSiteCollections { get; set; }
    }
}
