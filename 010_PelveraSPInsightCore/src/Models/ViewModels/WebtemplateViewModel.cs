/*
 * Wraps a site template data model as a set of string properties and compares two such wrappers,
 * reporting the labels of the properties whose text differs. The constructor copies each field
 * from a WebTemplate and logs and swallows any exception, so a failed copy leaves a partly filled
 * object instead of throwing. GetDifference follows the static siteTemplatesSelectedProperties
 * list: it compares all 16 properties when the list is null and only the named ones otherwise.
 * GetLiveDifference ignores that list and always compares the same 14 properties, leaving out
 * ImageUrl and UserLicensingId. Every comparison is ordinal string inequality, so a difference in
 * case, or null against empty text, counts as a difference.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Public WebtemplateViewModel for comparing SharePoint SiteTemplate properties
    /// </summary>
    public class WebtemplateViewModel
    {
        /// <summary>
        /// Copies the fields in a fixed order inside one try block. If webtemp is null, the first
        /// read throws, the exception is logged and every property stays null; two objects built
        /// this way then compare as equal on every property. If a later read throws, the properties
        /// assigned before it keep their values and the rest stay null.
        /// </summary>
        public WebtemplateViewModel(WebTemplate webtemp)
        {
            try
            {
                Name = webtemp.Name;
                AllowGlobalFeaturesAssociation = webtemp.AllowGlobalFeaturesAssociation;
                CompatibilityLevel = webtemp.CompatibilityLevel;
                DisplayCategory = webtemp.DisplayCategory;
                // The data model member is spelled FileterCategory, but the view model exposes it
                // as FilterCategory, and that is the name the selection list must contain.
                FilterCategory = webtemp.FileterCategory;
                ImageUrl = webtemp.ImageUrl;
                IsCustomTemplate = webtemp.IsCustomTemplate;
                IsFarmWideTemplate = webtemp.IsFarmWideTemplate;
                // IsHidden is the only field converted with ToString here, and the comparisons see
                // only the resulting text, not the original value.
                IsHidden = webtemp.IsHidden.ToString();
                IsRootWebonly = webtemp.IsRootWebonly;
                IssubwebOnly = webtemp.IssubwebOnly;
                LCID = webtemp.LCID;
                SupportsMultipleUI = webtemp.SupportsMultipleUI;
                Title = webtemp.Title;
                UserLicensingId = webtemp.UserLicensingId;
                VisibilityFeatureDependencyId = webtemp.VisibilityFeatureDependencyId;
            }
            catch(Exception ex)
            {
                // Passes two context labels and the exception to the shared error log writer. The
                // constructor then returns normally, so a caller can tell that the copy failed
                // only from the properties that were left null.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("siteTemplatelateViewModel", "WebtemplateViewModel", ex);
            }
        }
        /// <summary>
        /// SiteTemplate name
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// SiteTemplate title
        /// </summary>
        public string Title { get; set; }
        /// <summary>
        /// SiteTemplate AllowGlobalFeaturesAssociation
        /// </summary>
        [DisplayName("Allow global features association")]
        public string AllowGlobalFeaturesAssociation { get; set; }
        /// <summary>
        /// SiteTemplate CompatibilityLevel
        /// </summary>
        [DisplayName("Compatibility level")]
        public string CompatibilityLevel { get; set; }
        /// <summary>
        /// SiteTemplate DisplayCategory
        /// </summary>
        [DisplayName("Display category")]
        public string DisplayCategory { get; set; }
        /// <summary>
        /// SiteTemplate FilterCategory
        /// </summary>
        [DisplayName("Filter category")]
        public string FilterCategory { get; set; }
        /// <summary>
        /// SiteTemplate ImageUrl
        /// </summary>
        public string ImageUrl { get; set; }
        /// <summary>
        /// SiteTemplate IsCustomTemplate
        /// </summary>
        [DisplayName("Is custom template")]
        public string IsCustomTemplate { get; set; }
        /// <summary>
        /// SiteTemplate IsFarmWideTemplate
        /// </summary>
        [DisplayName("Is farm wide template")]
        public string IsFarmWideTemplate { get; set; }
        /// <summary>
        /// SiteTemplate IsHidden
        /// </summary>
        [DisplayName("Is Hidden")]
        public string IsHidden { get; set; }
        /// <summary>
        /// SiteTemplate IsRootWebonly
        /// </summary>
        [DisplayName("Is Root Web only")]
        public string IsRootWebonly { get; set; }
        /// <summary>
        /// SiteTemplate IssubwebOnly
        /// </summary>
        [DisplayName("Is Sub Web only")]
        public string IssubwebOnly { get; set; }
        /// <summary>
        /// SiteTemplate LCID
        /// </summary>
        public string LCID { get; set; }
        /// <summary>
        /// SiteTemplate SupportsMultipleUI
        /// </summary>
        [DisplayName("Supports multiple UI")]
        public string SupportsMultipleUI { get; set; }
        /// <summary>
        /// SiteTemplate UserLicensingId
        /// </summary>
        [DisplayName("User licensing ID")]
        public string UserLicensingId { get; set; }
        /// <summary>
        /// SiteTemplate VisibilityFeatureDependencyId
        /// </summary>
        [DisplayName("Visibility feature dependency ID")]
        public string VisibilityFeatureDependencyId { get; set; }
        /// <summary>
        /// SiteTemplate selected properties
        /// </summary>
        public static List<string> siteTemplatesSelectedProperties = null;
    }

    /// <summary>
    /// Extends WebtemplateViewModel to find out the difference between the properties of two Web templates
    /// </summary>
    public static class WebtemplateViewModelExtension
    {
        /// <summary>
        /// Associate with WebtemplateViewModelCallback.
        /// </summary>
        public delegate void WebtemplateViewModelCallback(WebtemplateViewModel templateSource);
        /// <summary>
        /// Get which are the propertis not same in two different Web templates.
        /// </summary>
        public static List<string> GetDifference(this WebtemplateViewModel templateSource, WebtemplateViewModel templateDestination)
        {
            // A new list is built on each call; it is empty, never null, when nothing differs.
            List<string> templateProperties = new List<string>();
            // A null list means compare everything; an empty but non-null list selects nothing, so
            // the result is empty. List Contains uses ordinal equality, so entries must be the
            // property names, such as "FilterCategory", with the exact case.
            if (WebtemplateViewModel.siteTemplatesSelectedProperties != null)
            {
                // Example: with the selection ["IsHidden", "Title"], source IsHidden "x",
                // destination IsHidden "y" and equal titles, only the IsHidden check passes both
                // tests, giving ["Is Hidden"]. Output order follows these checks, not the order of
                // the selection.
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("AllowGlobalFeaturesAssociation") && templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
                {
                    // Most labels are literals that repeat the DisplayName texts on the
                    // properties. They are not read from the attributes, so changing an attribute
                    // does not change the label reported here.
                    templateProperties.Add("Allow global features association");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("CompatibilityLevel") && templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
                {
                    templateProperties.Add("Compatibility level");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("DisplayCategory") && templateSource.DisplayCategory != templateDestination.DisplayCategory)
                {
                    templateProperties.Add("Display category");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("FilterCategory") && templateSource.FilterCategory != templateDestination.FilterCategory)
                {
                    templateProperties.Add("Filter category");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("ImageUrl") && templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    // ImageUrl has no DisplayName attribute, and its label is the property name
                    // itself, unlike the spaced labels around it.
                    templateProperties.Add("ImageUrl");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("IsCustomTemplate") && templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    templateProperties.Add("Is custom template");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("IsFarmWideTemplate") && templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
                {
                    templateProperties.Add("Is farm wide template");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("IsHidden") && templateSource.IsHidden != templateDestination.IsHidden)
                {
                    templateProperties.Add("Is Hidden");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("IsRootWebonly") && templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
                {
                    templateProperties.Add("Is Root Web only");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("IssubwebOnly") && templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
                {
                    templateProperties.Add("Is Sub Web only");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("LCID") && templateSource.LCID != templateDestination.LCID)
                {
                    templateProperties.Add("LCID");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("Name") && templateSource.Name != templateDestination.Name)
                {
                    templateProperties.Add("Name");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("SupportsMultipleUI") && templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
                {
                    templateProperties.Add("Supports multiple UI");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("Title") && templateSource.Title != templateDestination.Title)
                {
                    templateProperties.Add("Title");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("UserLicensingId") && templateSource.UserLicensingId != templateDestination.UserLicensingId)
                {
                    templateProperties.Add("User licensing ID");
                }
                if (WebtemplateViewModel.siteTemplatesSelectedProperties.Contains("VisibilityFeatureDependencyId") && templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
                {
                    templateProperties.Add("Visibility feature dependency ID");
                }
            }
            else
            {
                // Unfiltered branch: the same 16 properties, in the same order and with the same
                // labels as above. A null selection and a selection naming all 16 properties give
                // identical results.
                if (templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
                {
                    templateProperties.Add("Allow global features association");
                }
                if (templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
                {
                    templateProperties.Add("Compatibility level");
                }
                if (templateSource.DisplayCategory != templateDestination.DisplayCategory)
                {
                    templateProperties.Add("Display category");
                }
                if (templateSource.FilterCategory != templateDestination.FilterCategory)
                {
                    templateProperties.Add("Filter category");
                }
                if (templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    templateProperties.Add("ImageUrl");
                }
                if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    templateProperties.Add("Is custom template");
                }
                if (templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
                {
                    templateProperties.Add("Is farm wide template");
                }
                if (templateSource.IsHidden != templateDestination.IsHidden)
                {
                    templateProperties.Add("Is Hidden");
                }
                if (templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
                {
                    templateProperties.Add("Is Root Web only");
                }
                if (templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
                {
                    templateProperties.Add("Is Sub Web only");
                }
                if (templateSource.LCID != templateDestination.LCID)
                {
                    templateProperties.Add("LCID");
                }
                // In this branch Name is always compared, so two templates with different names
                // always yield at least the label "Name".
                if (templateSource.Name != templateDestination.Name)
                {
                    templateProperties.Add("Name");
                }
                if (templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
                {
                    templateProperties.Add("Supports multiple UI");
                }
                if (templateSource.Title != templateDestination.Title)
                {
                    templateProperties.Add("Title");
                }
                if (templateSource.UserLicensingId != templateDestination.UserLicensingId)
                {
                    templateProperties.Add("User licensing ID");
                }
                if (templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
                {
                    templateProperties.Add("Visibility feature dependency ID");
                }
            }
            // The list holds at most 16 labels, one for each property compared.
            return templateProperties;
        }

        /// <summary>
        /// Compares a fixed set of 14 properties whatever siteTemplatesSelectedProperties holds,
        /// skipping ImageUrl and UserLicensingId; labels and their order otherwise match
        /// GetDifference. For example, two templates that differ only in ImageUrl give an empty
        /// list here, but ["ImageUrl"] from GetDifference with a null selection.
        /// </summary>
        public static List<string> GetLiveDifference(this WebtemplateViewModel templateSource, WebtemplateViewModel templateDestination)
        {
            // A new list is built per call, as in GetDifference, and it stays empty rather than
            // null when the compared properties all match.
            List<string> templateProperties = new List<string>();
            if (templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
            {
                templateProperties.Add("Allow global features association");
            }
            if (templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
            {
                templateProperties.Add("Compatibility level");
            }
            if (templateSource.DisplayCategory != templateDestination.DisplayCategory)
            {
                templateProperties.Add("Display category");
            }
            if (templateSource.FilterCategory != templateDestination.FilterCategory)
            {
                templateProperties.Add("Filter category");
            }
            if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
            {
                templateProperties.Add("Is custom template");
            }
            if (templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
            {
                templateProperties.Add("Is farm wide template");
            }
            if (templateSource.IsHidden != templateDestination.IsHidden)
            {
                templateProperties.Add("Is Hidden");
            }
            if (templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
            {
                templateProperties.Add("Is Root Web only");
            }
            if (templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
            {
                templateProperties.Add("Is Sub Web only");
            }
            if (templateSource.LCID != templateDestination.LCID)
            {
                templateProperties.Add("LCID");
            }
            if (templateSource.Name != templateDestination.Name)
            {
                templateProperties.Add("Name");
            }
            if (templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
            {
                templateProperties.Add("Supports multiple UI");
            }
            if (templateSource.Title != templateDestination.Title)
            {
                templateProperties.Add("Title");
            }
            // UserLicensingId is skipped between Title and this check, so a difference in that
            // property alone is not reported by this method.
            if (templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
            {
                templateProperties.Add("Visibility feature dependency ID");
            }
            // The list holds at most 14 labels, since only the properties above are compared.
            return templateProperties;
        }
    }
}
