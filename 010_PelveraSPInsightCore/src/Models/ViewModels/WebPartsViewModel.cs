/*
 * Presents one web part record as a flat set of string properties for display. The constructor
 * copies every field of a DataModels.WebPart into matching properties. If the copy fails, it logs
 * the error through ErrorLog instead of throwing. DisplayName attributes give readable labels to
 * any System.ComponentModel-based view, such as a property grid or bound columns. A static list of
 * selected property names is shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class WebPartsViewModel
    {
        /// <summary>
        /// Static, so every instance and caller sees the same list. It is declared without an
        /// initializer, so it holds null until some code assigns it.
        /// </summary>
        public static List<string> siteWebPartSelectedProperties;

        /// <summary>
        /// The record passed in is read only once. Later changes to the WebPart are not reflected
        /// here, and the properties can be overwritten afterwards through their public setters.
        /// </summary>
        public WebPartsViewModel(Pelvera.SPInsight.Core.Models.DataModels.WebPart webpart)
        {
            try
            {
                // When given null, the constructor copies nothing, and every property keeps its
                // default of null.
                if (webpart != null)
                {
                    // Every source member must be assignable to string for these lines to compile.
                    // Any formatting, such as for dates or sizes, therefore comes from the WebPart
                    // itself. If one read throws, the properties assigned before it keep their
                    // values and the rest stay null.
                    Author = webpart.Author;
                    CharSetName = webpart.CharSetName;
                    WebPartType = webpart.WebPartType;
                    CheckedOutByUser = webpart.CheckedOutByUser;
                    CheckedOutDate = webpart.CheckedOutDate;
                    CheckInComment = webpart.CheckInComment;
                    CheckOutType = webpart.CheckOutType;
                    CustomizedPageStatus = webpart.CustomizedPageStatus;
                    DocumentLibrary = webpart.DocumentLibrary;
                    EffectiveAuditMask = webpart.EffectiveAuditMask;
                    EffectiveRawPermissions = webpart.EffectiveRawPermissions;
                    Generator = webpart.Generator;
                    IconUrl = webpart.IconUrl;
                    InDocumentLibrary = webpart.InDocumentLibrary;
                    Length = webpart.Length;
                    Level = webpart.Level;
                    LockedByUser = webpart.LockedByUser;
                    LockedDate = webpart.LockedDate;
                    LockExpires = webpart.LockExpires;
                    LockType = webpart.LockType;
                    MajorVersion = webpart.MajorVersion;
                    MinorVersion = webpart.MinorVersion;
                    ModifiedBy = webpart.ModifiedBy;
                    ParentFolder = webpart.ParentFolder;
                    RequiresCheckout = webpart.RequiresCheckout;
                    ServerRelativeUrl = webpart.ServerRelativeUrl;
                    SizeinKB = webpart.SizeinKB;
                    TimeCreated = webpart.TimeCreated;
                    TimeLastModified = webpart.TimeLastModified;
                    Site = webpart.Site;
                    WebPartName = webpart.WebPartName;
                    WebPartTitle = webpart.WebPartTitle;
                }
            }
            catch (Exception exception)
            {
                // The exception is logged with the class and constructor name and then swallowed.
                // The caller still receives the possibly partly filled object with no sign of
                // failure.
                ActiveErrorLogWriter.WriteToLog("WebPartsViewModel", "WebPartsViewModel", exception);
            }
        }

        #region Public Properties

        /// <summary>
        /// DisplayName supplies the label shown by TypeDescriptor-based views. Properties without
        /// it are shown under their own name.
        /// </summary>
        [DisplayName("WebPart name")]
        public string WebPartName
        {
            get;
            set;
        }

        [DisplayName("WebPart title")]
        public string WebPartTitle
        {
            get;
            set;
        }

        [DisplayName("Parent folder")]
        public string ParentFolder
        {
            get;
            set;
        }

        [DisplayName("CharSet name")]
        public string CharSetName
        {
            get;
            set;
        }

        [DisplayName("Checked out by user")]
        public string CheckedOutByUser
        {
            get;
            set;
        }

        [DisplayName("Checked out date")]
        public string CheckedOutDate
        {
            get;
            set;
        }

        [DisplayName("Check in comment")]
        public string CheckInComment
        {
            get;
            set;
        }

        [DisplayName("Check out type")]
        public string CheckOutType
        {
            get;
            set;
        }

        [DisplayName("Customized page status")]
        public string CustomizedPageStatus
        {
            get;
            set;
        }

        [DisplayName("Document library")]
        public string DocumentLibrary
        {
            get;
            set;
        }

        [DisplayName("Effective audit mask")]
        public string EffectiveAuditMask
        {
            get;
            set;
        }

        [DisplayName("Effective raw permissions")]
        public string EffectiveRawPermissions
        {
            get;
            set;
        }

        /// <summary>
        /// Has no DisplayName, so views show it under the property name "Generator". The same holds
        /// for Length, Level and Author.
        /// </summary>
        public string Generator
        {
            get;
            set;
        }

        [DisplayName("Icon URL")]
        public string IconUrl
        {
            get;
            set;
        }

        [DisplayName("In Document library")]
        public string InDocumentLibrary
        {
            get;
            set;
        }

        public string Length
        {
            get;
            set;
        }

        public string Level
        {
            get;
            set;
        }

        [DisplayName("Locked by user")]
        public string LockedByUser
        {
            get;
            set;
        }

        [DisplayName("Locked date")]
        public string LockedDate
        {
            get;
            set;
        }

        [DisplayName("Lock expires")]
        public string LockExpires
        {
            get;
            set;
        }

        [DisplayName("Lock type")]
        public string LockType
        {
            get;
            set;
        }

        [DisplayName("Major version")]
        public string MajorVersion
        {
            get;
            set;
        }

        [DisplayName("Minor version")]
        public string MinorVersion
        {
            get;
            set;
        }

        [DisplayName("Modified by")]
        public string ModifiedBy
        {
            get;
            set;
        }

        [DisplayName("Requires check out")]
        public string RequiresCheckout
        {
            get;
            set;
        }

        [DisplayName("Server relative url")]
        public string ServerRelativeUrl
        {
            get;
            set;
        }

        [DisplayName("Time created")]
        public string TimeCreated
        {
            get;
            set;
        }

        [DisplayName("Time last modified")]
        public string TimeLastModified
        {
            get;
            set;
        }

        [DisplayName("Site")]
        public string Site
        {
            get;
            set;
        }

        [DisplayName("WebPart type")]
        public string WebPartType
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
        /// Held as text like every other property, so sorting on it in a bound view orders the
        /// values as strings rather than by size.
        /// </summary>
        [DisplayName("Size in KB")]
        public string SizeinKB
        {
            get;
            set;
        }

        #endregion
    }
}
