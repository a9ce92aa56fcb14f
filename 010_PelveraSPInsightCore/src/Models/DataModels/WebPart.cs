/*
 * Describes one web part file found in a site for a given job, keyed by uniqueId and tied to its
 * containing Web through the web property. Site and site collection identity are plain strings,
 * including SiteCollectionID. File details such as dates, versions, size and checkout state are
 * kept as text too.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class WebPart
    {
        [Key]
        public int uniqueId { get; set; }
        public string SiteUrl { get; set; }
        public string SiteCollectionUrl { get; set; }
        public string SiteCollectionID { get; set; }
        public int JobId { get; set; }
        public string ParentFolder { get; set; }
        public string WebPartTitle { get; set; }
        public string WebPartName { get; set; }

        public string CharSetName { get; set; }
        public string CheckedOutByUser { get; set; }
        public string CheckedOutDate { get; set; }
        public string CheckInComment { get; set; }
        public string CheckOutType { get; set; }
        public string CustomizedPageStatus { get; set; }
        public string DocumentLibrary { get; set; }

        public string EffectiveAuditMask { get; set; }
        public string EffectiveRawPermissions { get; set; }
        public string Generator { get; set; }
        public string IconUrl { get; set; }
     
        public string InDocumentLibrary { get; set; }
        /// <summary>
        /// Length and SizeinKB are separate strings; nothing here derives one from the other, so
        /// they can disagree.
        /// </summary>
        public string Length { get; set; }
        public string Level { get; set; }
        public string LockedByUser { get; set; }
        public string LockedDate { get; set; }
        public string LockExpires { get; set; }
        public string LockType { get; set; }
        public string MajorVersion { get; set; }
        public string MinorVersion { get; set; }
        public string ModifiedBy { get; set; }
        public string RequiresCheckout { get; set; }
        public string ServerRelativeUrl { get; set; }
        /// <summary>
        /// Times are text, so they sort by character rather than by time unless parsed.
        /// </summary>
        public string TimeCreated { get; set; }
        public string TimeLastModified { get; set; }
        public string Site { get; set; }
        public string WebPartType { get; set; }
        public string Author { get; set; }
        public string SizeinKB { get; set; }
        public virtual Web web { get; set; }
    }
}
