/*
 * Compares two web part view models property by property and returns the display labels of the
 * properties whose values differ, in a fixed order. One extension method does all the work and
 * reads the static selection list on WebPartsViewModel to set its scope. When that list is null,
 * all 32 properties are compared; when it is set, only the properties whose names it contains are
 * compared. Because the selection is static, a value assigned to it applies to every later
 * comparison until it is changed again, so callers must set it before calling GetDifference.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Static holder for the comparison extension; it keeps no state of its own and reads only the
    /// shared selection list on WebPartsViewModel.
    /// </summary>
    public static class WebPartsViewModelExtension
    {
        /// <summary>
        /// Delegate type for a handler that receives one WebPartsViewModel and returns nothing;
        /// GetDifference neither takes nor calls it.
        /// </summary>
        public delegate void WebPartsViewModelExtensionCallback(WebPartsViewModel WebpartSource);

        /// <summary>
        /// Returns one label for each property whose values differ, using each property type's !=
        /// operator. Labels follow the order of the checks below, not the order of the selection
        /// list, and each appears at most once, even if the selection names a property twice.
        /// Example: a selection holding "Author" and "Length", with differing authors and equal
        /// lengths, gives ["Author"].
        /// </summary>
        public static List<string> GetDifference(this WebPartsViewModel WebpartOrigin, WebPartsViewModel WebpartDestination)
        {
            // A new list is built on each call, so the caller owns the result; it is empty, not
            // null, when nothing differs.
            List<string> WebpartProperties = new List<string>();
           
            // A null selection means no filter and takes the unfiltered branch. A non-null but
            // empty selection selects nothing, so the result is empty even when every property
            // differs.
            if (WebPartsViewModel.siteWebPartSelectedProperties != null)
            {
                // Each check tests the selection before reading any property. Because &&
                // short-circuits, unselected properties are never read, and with an empty
                // selection even null view models return an empty list without throwing.
                if(WebPartsViewModel.siteWebPartSelectedProperties.Contains("Author") && WebpartOrigin.Author != WebpartDestination.Author)
                {
                    WebpartProperties.Add("Author");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CharSetName") && WebpartOrigin.CharSetName != WebpartDestination.CharSetName)
                {
                    // The selection key is the property name "CharSetName", but the label added is
                    // "CharSet name". Callers fill the selection with property names and read back
                    // display labels, so the two sets of strings are not interchangeable.
                    WebpartProperties.Add("CharSet name");
                }
                // The checkout user and the checkout date are separate checks, so a file checked
                // out again by the same user at another time reports only "Checked out date".
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CheckedOutByUser") && WebpartOrigin.CheckedOutByUser != WebpartDestination.CheckedOutByUser)
                {
                    WebpartProperties.Add("Checked out by user");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CheckedOutDate") && WebpartOrigin.CheckedOutDate != WebpartDestination.CheckedOutDate)
                {
                    WebpartProperties.Add("Checked out date");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CheckInComment") && WebpartOrigin.CheckInComment != WebpartDestination.CheckInComment)
                {
                    WebpartProperties.Add("Check in comment");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CheckOutType") && WebpartOrigin.CheckOutType != WebpartDestination.CheckOutType)
                {
                    WebpartProperties.Add("Check out type");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("CustomizedPageStatus") && WebpartOrigin.CustomizedPageStatus != WebpartDestination.CustomizedPageStatus)
                {
                    WebpartProperties.Add("Customized page status");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("DocumentLibrary") && WebpartOrigin.DocumentLibrary != WebpartDestination.DocumentLibrary)
                {
                    WebpartProperties.Add("Document library");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("EffectiveAuditMask") && WebpartOrigin.EffectiveAuditMask != WebpartDestination.EffectiveAuditMask)
                {
                    WebpartProperties.Add("Effective audit mask");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("EffectiveRawPermissions") && WebpartOrigin.EffectiveRawPermissions != WebpartDestination.EffectiveRawPermissions)
                {
                    WebpartProperties.Add("Effective raw permissions");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("Generator") && WebpartOrigin.Generator != WebpartDestination.Generator)
                {
                    WebpartProperties.Add("Generator");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("IconUrl") && WebpartOrigin.IconUrl != WebpartDestination.IconUrl)
                {
                    WebpartProperties.Add("Icon URL");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("InDocumentLibrary") && WebpartOrigin.InDocumentLibrary != WebpartDestination.InDocumentLibrary)
                {
                    WebpartProperties.Add("In Document library");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("Length") && WebpartOrigin.Length != WebpartDestination.Length)
                {
                    WebpartProperties.Add("Length");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("Level") && WebpartOrigin.Level != WebpartDestination.Level)
                {
                    WebpartProperties.Add("Level");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("LockedByUser") && WebpartOrigin.LockedByUser != WebpartDestination.LockedByUser)
                {
                    WebpartProperties.Add("Locked by user");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("LockedDate") && WebpartOrigin.LockedDate != WebpartDestination.LockedDate)
                {
                    WebpartProperties.Add("Locked date");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("LockExpires") && WebpartOrigin.LockExpires != WebpartDestination.LockExpires)
                {
                    WebpartProperties.Add("Lock expires");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("LockType") && WebpartOrigin.LockType != WebpartDestination.LockType)
                {
                    WebpartProperties.Add("Lock type");
                }
                // Major and minor versions are compared independently. A change from major 1,
                // minor 0 to major 2, minor 1 adds "Major version" and then "Minor version"; a
                // change of the minor part alone adds only the second label.
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("MajorVersion") && WebpartOrigin.MajorVersion != WebpartDestination.MajorVersion)
                {
                    WebpartProperties.Add("Major version");
                }
                // Reached whatever the outcome of the major version check, since every check here
                // is an independent if rather than an else-if.
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("MinorVersion") && WebpartOrigin.MinorVersion != WebpartDestination.MinorVersion)
                {
                    WebpartProperties.Add("Minor version");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("ModifiedBy") && WebpartOrigin.ModifiedBy != WebpartDestination.ModifiedBy)
                {
                    WebpartProperties.Add("Modified by");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("ParentFolder") && WebpartOrigin.ParentFolder != WebpartDestination.ParentFolder)
                {
                    WebpartProperties.Add("Parent folder");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("RequiresCheckout") && WebpartOrigin.RequiresCheckout != WebpartDestination.RequiresCheckout)
                {
                    WebpartProperties.Add("Requires check out");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("ServerRelativeUrl") && WebpartOrigin.ServerRelativeUrl != WebpartDestination.ServerRelativeUrl)
                {
                    // This label ends in lower-case "url", while the IconUrl label ends in "URL";
                    // any code that matches on labels has to use these exact strings.
                    WebpartProperties.Add("Server relative url");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("Site") && WebpartOrigin.Site != WebpartDestination.Site)
                {
                    WebpartProperties.Add("Site");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("SizeinKB") && WebpartOrigin.SizeinKB != WebpartDestination.SizeinKB)
                {
                    WebpartProperties.Add("Size in KB");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("TimeCreated") && WebpartOrigin.TimeCreated != WebpartDestination.TimeCreated)
                {
                    WebpartProperties.Add("Time created");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("TimeLastModified") && WebpartOrigin.TimeLastModified != WebpartDestination.TimeLastModified)
                {
                    WebpartProperties.Add("Time last modified");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("WebPartName") && WebpartOrigin.WebPartName != WebpartDestination.WebPartName)
                {
                    // The three web part checks come last, so their labels, when present, always
                    // close the list, in the order name, title, type.
                    WebpartProperties.Add("WebPart name");
                }
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("WebPartTitle") && WebpartOrigin.WebPartTitle != WebpartDestination.WebPartTitle)
                {
                    WebpartProperties.Add("WebPart title");
                }
                // Last filtered check. A property added to the view model is not compared until a
                // check for it is added here and in the unfiltered branch, with the same label in
                // both.
                if (WebPartsViewModel.siteWebPartSelectedProperties.Contains("WebPartType") && WebpartOrigin.WebPartType != WebpartDestination.WebPartType)
                {
                    WebpartProperties.Add("WebPart type");
                }
                
            }
            else
            {
                // Unfiltered branch: the same 32 properties, in the same order and with the same
                // labels as above. A null selection and a selection naming all 32 keys therefore
                // return identical lists.
                if (WebpartOrigin.Author != WebpartDestination.Author)
                {
                    WebpartProperties.Add("Author");
                }
                if (WebpartOrigin.CharSetName != WebpartDestination.CharSetName)
                {
                    WebpartProperties.Add("CharSet name");
                }
                if (WebpartOrigin.CheckedOutByUser != WebpartDestination.CheckedOutByUser)
                {
                    WebpartProperties.Add("Checked out by user");
                }
                if (WebpartOrigin.CheckedOutDate != WebpartDestination.CheckedOutDate)
                {
                    WebpartProperties.Add("Checked out date");
                }
                if (WebpartOrigin.CheckInComment != WebpartDestination.CheckInComment)
                {
                    WebpartProperties.Add("Check in comment");
                }
                if (WebpartOrigin.CheckOutType != WebpartDestination.CheckOutType)
                {
                    WebpartProperties.Add("Check out type");
                }
                if (WebpartOrigin.CustomizedPageStatus != WebpartDestination.CustomizedPageStatus)
                {
                    WebpartProperties.Add("Customized page status");
                }
                if (WebpartOrigin.DocumentLibrary != WebpartDestination.DocumentLibrary)
                {
                    WebpartProperties.Add("Document library");
                }
                if (WebpartOrigin.EffectiveAuditMask != WebpartDestination.EffectiveAuditMask)
                {
                    WebpartProperties.Add("Effective audit mask");
                }
                if (WebpartOrigin.EffectiveRawPermissions != WebpartDestination.EffectiveRawPermissions)
                {
                    WebpartProperties.Add("Effective raw permissions");
                }
                if (WebpartOrigin.Generator != WebpartDestination.Generator)
                {
                    WebpartProperties.Add("Generator");
                }
                if (WebpartOrigin.IconUrl != WebpartDestination.IconUrl)
                {
                    WebpartProperties.Add("Icon URL");
                }
                if (WebpartOrigin.InDocumentLibrary != WebpartDestination.InDocumentLibrary)
                {
                    WebpartProperties.Add("In Document library");
                }
                if (WebpartOrigin.Length != WebpartDestination.Length)
                {
                    WebpartProperties.Add("Length");
                }
                if (WebpartOrigin.Level != WebpartDestination.Level)
                {
                    WebpartProperties.Add("Level");
                }
                if (WebpartOrigin.LockedByUser != WebpartDestination.LockedByUser)
                {
                    WebpartProperties.Add("Locked by user");
                }
                if (WebpartOrigin.LockedDate != WebpartDestination.LockedDate)
                {
                    WebpartProperties.Add("Locked date");
                }
                if (WebpartOrigin.LockExpires != WebpartDestination.LockExpires)
                {
                    WebpartProperties.Add("Lock expires");
                }
                if (WebpartOrigin.LockType != WebpartDestination.LockType)
                {
                    WebpartProperties.Add("Lock type");
                }
                if (WebpartOrigin.MajorVersion != WebpartDestination.MajorVersion)
                {
                    WebpartProperties.Add("Major version");
                }
                if (WebpartOrigin.MinorVersion != WebpartDestination.MinorVersion)
                {
                    WebpartProperties.Add("Minor version");
                }
                if (WebpartOrigin.ModifiedBy != WebpartDestination.ModifiedBy)
                {
                    WebpartProperties.Add("Modified by");
                }
                if (WebpartOrigin.ParentFolder != WebpartDestination.ParentFolder)
                {
                    WebpartProperties.Add("Parent folder");
                }
                if (WebpartOrigin.RequiresCheckout != WebpartDestination.RequiresCheckout)
                {
                    WebpartProperties.Add("Requires check out");
                }
                if (WebpartOrigin.ServerRelativeUrl != WebpartDestination.ServerRelativeUrl)
                {
                    WebpartProperties.Add("Server relative url");
                }
                if (WebpartOrigin.Site != WebpartDestination.Site)
                {
                    WebpartProperties.Add("Site");
                }
                if (WebpartOrigin.SizeinKB != WebpartDestination.SizeinKB)
                {
                    WebpartProperties.Add("Size in KB");
                }
                if (WebpartOrigin.TimeCreated != WebpartDestination.TimeCreated)
                {
                    WebpartProperties.Add("Time created");
                }
                if (WebpartOrigin.TimeLastModified != WebpartDestination.TimeLastModified)
                {
                    WebpartProperties.Add("Time last modified");
                }
                if (WebpartOrigin.WebPartName != WebpartDestination.WebPartName)
                {
                    WebpartProperties.Add("WebPart name");
                }
                if (WebpartOrigin.WebPartTitle != WebpartDestination.WebPartTitle)
                {
                    WebpartProperties.Add("WebPart title");
                }
                if (WebpartOrigin.WebPartType != WebpartDestination.WebPartType)
                {
                    // Final unfiltered check, matching the last filtered one so that both branches
                    // end on the same label.
                    WebpartProperties.Add("WebPart type");
                }

            }
            // Returned as a mutable list; since each call builds its own, changes the caller makes
            // to it do not affect later comparisons.
            return WebpartProperties;
        }
    }
}
