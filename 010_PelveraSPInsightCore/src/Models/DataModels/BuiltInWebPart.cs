/*
 * Holds one captured web part file as a flat record: a surrogate uniqueId key, the SiteUrl and
 * SiteCollectionUrl it came from, the JobId of the run, and its file, check-out, lock and version
 * details. Every attribute other than uniqueId and JobId is a string, so sizes, dates and version
 * numbers arrive as text. ReportConfigWebParts has similarly named fields typed as float and
 * DateTime, so copying values across needs parsing at that point.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class BuiltInWebPart
    {
        /// <summary>
        /// uniqueId is the row identity; WebPartUniqueID further down is a separate string and is
        /// not the key.
        /// </summary>
        [Key]
        public int uniqueId
        {
            get;
            set;
        }
        public string SiteUrl
        {
            get;
            set;
        }
        public string SiteCollectionUrl
        {
            get;
            set;
        }
        public int JobId
        {
            get;
            set;
        }
        public string Author
        {
            get;
            set;
        }
        /// <summary>
        /// A size as text; nothing here checks that it is numeric.
        /// </summary>
        public string SizeInKB
        {
            get;
            set;
        }
        public string ParentFolder
        {
            get;
            set;
        }
        /// <summary>
        /// Title and name are kept apart, and either may be null since nothing requires them.
        /// </summary>
        public string WebPartTitle
        {
            get;
            set;
        }
        public string WebPartName
        {
            get;
            set;
        }
        public string BackwardLinks
        {
            get;
            set;
        }
        public string CharSetName
        {
            get;
            set;
        }
        public string CheckedOutByUser
        {
            get;
            set;
        }
        /// <summary>
        /// The check-out, lock and time fields are dates held as strings, so comparing or sorting
        /// them orders by text unless they are parsed first.
        /// </summary>
        public string CheckedOutDate
        {
            get;
            set;
        }
        public string CheckInComment
        {
            get;
            set;
        }
        public string CheckOutExpires
        {
            get;
            set;
        }
        public string CheckOutStatus
        {
            get;
            set;
        }
        public string CheckOutType
        {
            get;
            set;
        }
        public string CustomizedPageStatus
        {
            get;
            set;
        }
        public string DocumentLibrary
        {
            get;
            set;
        }
        public string EffectiveAuditMask
        {
            get;
            set;
        }
        public string EffectiveRawPermissions
        {
            get;
            set;
        }
        public string ETag
        {
            get;
            set;
        }
        public string Exists
        {
            get;
            set;
        }
        public string ForwardLinks
        {
            get;
            set;
        }
        public string GeneratingConverterId
        {
            get;
            set;
        }
        public string Generator
        {
            get;
            set;
        }
        public string IconUrl
        {
            get;
            set;
        }
        public string InDocumentLibrary
        {
            get;
            set;
        }
        public string IsConvertedFile
        {
            get;
            set;
        }
        public string IsIRMed
        {
            get;
            set;
        }
        public string IsSharedAccessRequested
        {
            get;
            set;
        }
        public string Item
        {
            get;
            set;
        }
        /// <summary>
        /// Length, LengthByUser and TotalLength are sizes stored as strings; summing them needs
        /// parsing, which fails on empty or non-numeric text.
        /// </summary>
        public string Length
        {
            get;
            set;
        }
        public string LengthByUser
        {
            get;
            set;
        }
        public string Level
        {
            get;
            set;
        }
        public string ListItemAllFields
        {
            get;
            set;
        }
        public string LockedByUser
        {
            get;
            set;
        }
        public string LockedDate
        {
            get;
            set;
        }
        public string LockExpires
        {
            get;
            set;
        }
        public string LockId
        {
            get;
            set;
        }
        public string LockType
        {
            get;
            set;
        }
        /// <summary>
        /// Major and minor versions are separate strings; combining them into a number or comparing
        /// versions means parsing each one.
        /// </summary>
        public string MajorVersion
        {
            get;
            set;
        }
        public string MinorVersion
        {
            get;
            set;
        }
        public string ModifiedBy
        {
            get;
            set;
        }
        public string ProgID
        {
            get;
            set;
        }
        public string RequiresCheckout
        {
            get;
            set;
        }
        public string ServerRedirected
        {
            get;
            set;
        }
        /// <summary>
        /// ServerRelativeUrl and Url are independent strings; the class does not derive one from
        /// the other.
        /// </summary>
        public string ServerRelativeUrl
        {
            get;
            set;
        }
        public string SourceFile
        {
            get;
            set;
        }
        public string SourceLeafName
        {
            get;
            set;
        }
        public string SourceUIVersion
        {
            get;
            set;
        }
        public string TimeCreated
        {
            get;
            set;
        }
        public string TimeLastModified
        {
            get;
            set;
        }
        public string TotalLength
        {
            get;
            set;
        }
        public string UIVersion
        {
            get;
            set;
        }
        public string UIVersionLabel
        {
            get;
            set;
        }
        /// <summary>
        /// A free-text value, while uniqueId is the int [Key], so a lookup by this value needs a
        /// string match and may find more than one row.
        /// </summary>
        public string WebPartUniqueID
        {
            get;
            set;
        }
        public string Url
        {
            get;
            set;
        }
        public string Versions
        {
            get;
            set;
        }
        /// <summary>
        /// Web is a single string, not a reference to a BuiltInSubSite row; linking the two is left
        /// to callers.
        /// </summary>
        public string Web
        {
            get;
            set;
        }
    }
}
