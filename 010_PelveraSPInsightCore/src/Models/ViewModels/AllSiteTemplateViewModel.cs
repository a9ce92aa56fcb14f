/*
 * Wraps an AllSiteTemplate as a flat view model with display captions. It offers two comparisons
 * of a source and a destination model, each returning readable labels for the properties that
 * differ. GetDifference honours the static siteTemplatesSelectedProperties, which every instance
 * shares, and tests all sixteen compared properties when that list is null. GetLiveDifference
 * ignores the list and always tests a fixed thirteen. FileterCategory is copied and shown, but
 * neither method compares it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class AllSiteTemplateViewModel
    {
        /// <summary>
        /// Names in this list must match the C# property names exactly, since List.Contains is
        /// case-sensitive. Names of properties GetDifference does not test, such as
        /// FileterCategory, have no effect. Null selects all sixteen, an empty list selects none
        /// and yields an empty result, and the value stays in force for every later call until it
        /// is reassigned.
        /// </summary>
        public static List<string> siteTemplatesSelectedProperties;

        /// <summary>
        /// Constructor of the AllSiteTemplateViewModel object.
        /// </summary>
        /// <param name="siteTemplate">AllSiteTemplate DataModels.</param>
        public AllSiteTemplateViewModel(AllSiteTemplate siteTemplate)
        {
            // A null siteTemplate leaves every string property null and ID at 0. An exception
            // during copying is logged and swallowed, leaving only the properties assigned before
            // it.
            try
            {
                if (siteTemplate != null)
                {
                    Name = siteTemplate.Name;
                    ID = siteTemplate.ID;
                    AllowGlobalFeaturesAssociation = siteTemplate.AllowGlobalFeaturesAssociation;
                    CompatibilityLevel = siteTemplate.CompatibilityLevel;
                    DisplayCategory = siteTemplate.DisplayCategory;
                    FileterCategory = siteTemplate.FileterCategory;
                    ImageUrl = siteTemplate.ImageUrl;
                    IsCustomTemplate = siteTemplate.IsCustomTemplate;
                    IsFarmWideTemplate = siteTemplate.IsFarmWideTemplate;
                    // IsHidden is the one value converted with ToString rather than copied. If the
                    // source value were a null reference this call would throw, and the catch
                    // would leave IsHidden and every later property unset.
                    IsHidden = siteTemplate.IsHidden.ToString();
                    IsRootWebonly = siteTemplate.IsRootWebonly;
                    IssubwebOnly = siteTemplate.IssubwebOnly;
                    LCID = siteTemplate.LCID;
                    SupportsMultipleUI = siteTemplate.SupportsMultipleUI;
                    Title = siteTemplate.Title;
                    UserLicensingId = siteTemplate.UserLicensingId;
                    VisibilityFeatureDependencyId = siteTemplate.VisibilityFeatureDependencyId;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AllSiteTemplateViewModel", "AllSiteTemplateViewModel", ex);
            }
        }


        #region Required Properties

        [DisplayName("Name")]
        public String Name { get; set; }

        /// <summary>
        /// Title, ID and LCID carry no DisplayName, so component-model consumers fall back to the
        /// property name as the caption.
        /// </summary>
        public String Title { get; set; }

       

        /// <summary>
        /// ID is the only non-string property, so GetDifference compares it as a number, for
        /// example 3 against 5; GetLiveDifference does not test it at all.
        /// </summary>
        public int ID
        {
            get;
            set;
        }

        #endregion Required Properties

        #region Optional Properties

        [DisplayName("Allow global features association")]
        public String AllowGlobalFeaturesAssociation { get; set; }

        [DisplayName("Compatibility level")]
        public String CompatibilityLevel { get; set; }

        [DisplayName("Display category")]
        public string DisplayCategory { get; set; }

        [DisplayName("Fileter category")]
        public string FileterCategory { get; set; }

        [DisplayName("Image Url")]
        public string ImageUrl { get; set; }
        
        /// <summary>
        /// The Is... flags are held as strings, so they compare as exact text: "True" and "true"
        /// count as different.
        /// </summary>
        [DisplayName("Is custom template")]
        public string IsCustomTemplate { get; set; }

        [DisplayName("Is farm wide template")]
        public string IsFarmWideTemplate { get; set; }

        [DisplayName("Is Hidden")]
        public string IsHidden { get; set; }

        [DisplayName("Is Root Web only")]
        public string IsRootWebonly { get; set; }

        [DisplayName("Is Sub Web only")]
        public string IssubwebOnly { get; set; }

        public String LCID { get; set; }

        [DisplayName("Supports multiple UI")]
        public String SupportsMultipleUI { get; set; }

        [DisplayName("User licensing ID")]
        public String UserLicensingId { get; set; }

        [DisplayName("Visibility feature dependency ID")]
        public String VisibilityFeatureDependencyId { get; set; }

        #endregion Optional Properties
    }

    public static class AllSiteTemplateViewModelExtension
    {
        #region Methods

        /// <summary>
        /// Tests each property in a fixed order and adds a label for each one whose source and
        /// destination values differ. String comparisons use ==, which compares by value, so null
        /// and an empty string count as different. Neither argument is null-checked: a null one
        /// throws NullReferenceException at its first property read, which does not happen when an
        /// empty selection list skips every test.
        /// </summary>
        public static List<String> GetDifference(this AllSiteTemplateViewModel templateSource, AllSiteTemplateViewModel templateDestination)
        {
            List<string> siteTempaltePropertyDifferences = new List<string>();

            // Example: with the list {"Title", "ID"} and models whose IDs are 3 and 5 and whose
            // titles match, the result is ["ID"]. A differing Name is not reported because Name is
            // not listed.
            if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties != null)
            {
                // Each block checks the name first and reads the two values only after that, so
                // unselected properties are never read.
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("AllowGlobalFeaturesAssociation"))
                {
                    if (templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
                    {
                        siteTempaltePropertyDifferences.Add("Allow global features association");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("CompatibilityLevel"))
                {
                    if (templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
                    {
                        siteTempaltePropertyDifferences.Add("Compatibility level");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("DisplayCategory"))
                {
                    if (templateSource.DisplayCategory != templateDestination.DisplayCategory)
                    {
                        siteTempaltePropertyDifferences.Add("Display category");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("ID"))
                {
                    if (templateSource.ID != templateDestination.ID)
                    {
                        siteTempaltePropertyDifferences.Add("ID");
                    }
                }
                // The selected branch labels this "ImageUrl", while the full branch below uses
                // "Image Url", which is the caption.
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("ImageUrl"))
                {
                    if (templateSource.ImageUrl != templateDestination.ImageUrl)
                    {
                        siteTempaltePropertyDifferences.Add("ImageUrl");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("IsCustomTemplate"))
                {
                    if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                    {
                        siteTempaltePropertyDifferences.Add("Is custom template");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("IsFarmWideTemplate"))
                {
                    if (templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
                    {
                        siteTempaltePropertyDifferences.Add("Is farm wide template");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("IsHidden"))
                {
                    if (templateSource.IsHidden != templateDestination.IsHidden)
                    {
                        siteTempaltePropertyDifferences.Add("Is Hidden");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("IsRootWebonly"))
                {
                    if (templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
                    {
                        siteTempaltePropertyDifferences.Add("Is Root Web only");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("IssubwebOnly"))
                {
                    if (templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
                    {
                        siteTempaltePropertyDifferences.Add("Is Sub Web only");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("LCID"))
                {
                    if (templateSource.LCID != templateDestination.LCID)
                    {
                        siteTempaltePropertyDifferences.Add("LCID");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("Name"))
                {
                    if (templateSource.Name != templateDestination.Name)
                    {
                        siteTempaltePropertyDifferences.Add("Name");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("SupportsMultipleUI"))
                {
                    if (templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
                    {
                        siteTempaltePropertyDifferences.Add("Supports multiple UI");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("Title"))
                {
                    if (templateSource.Title != templateDestination.Title)
                    {
                        siteTempaltePropertyDifferences.Add("Title");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("UserLicensingId"))
                {
                    if (templateSource.UserLicensingId != templateDestination.UserLicensingId)
                    {
                        siteTempaltePropertyDifferences.Add("User licensing ID");
                    }
                }
                if (AllSiteTemplateViewModel.siteTemplatesSelectedProperties.Contains("VisibilityFeatureDependencyId"))
                {
                    if (templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
                    {
                        siteTempaltePropertyDifferences.Add("Visibility feature dependency ID");
                    }
                }

            }
            else
            {
                // With no selection list, all sixteen compared properties are tested in the same
                // order as above, and the labels match the selected branch except ImageUrl,
                // reported here as "Image Url". Callers that match labels as text see either
                // spelling depending on whether a list is set.
                if (templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
                {
                    siteTempaltePropertyDifferences.Add("Allow global features association");
                }

                if (templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
                {
                    siteTempaltePropertyDifferences.Add("Compatibility level");
                }
                if (templateSource.DisplayCategory != templateDestination.DisplayCategory)
                {
                    siteTempaltePropertyDifferences.Add("Display category");
                }

                if (templateSource.ID != templateDestination.ID)
                {
                    siteTempaltePropertyDifferences.Add("ID");
                }

                if (templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    siteTempaltePropertyDifferences.Add("Image Url");
                }

                if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    siteTempaltePropertyDifferences.Add("Is custom template");
                }
                if (templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
                {
                    siteTempaltePropertyDifferences.Add("Is farm wide template");
                }
                if (templateSource.IsHidden != templateDestination.IsHidden)
                {
                    siteTempaltePropertyDifferences.Add("Is Hidden");
                }
                if (templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
                {
                    siteTempaltePropertyDifferences.Add("Is Root Web only");
                }
                if (templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
                {
                    siteTempaltePropertyDifferences.Add("Is Sub Web only");
                }
                if (templateSource.LCID != templateDestination.LCID)
                {
                    siteTempaltePropertyDifferences.Add("LCID");
                }
                if (templateSource.Name != templateDestination.Name)
                {
                    siteTempaltePropertyDifferences.Add("Name");
                }
                if (templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
                {
                    siteTempaltePropertyDifferences.Add("Supports multiple UI");
                }
                if (templateSource.Title != templateDestination.Title)
                {
                    siteTempaltePropertyDifferences.Add("Title");
                }
                if (templateSource.UserLicensingId != templateDestination.UserLicensingId)
                {
                    siteTempaltePropertyDifferences.Add("User licensing ID");
                }

                if (templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
                {
                    siteTempaltePropertyDifferences.Add("Visibility feature dependency ID");
                }
            }

            // Empty when nothing differs or nothing is selected; the list is created per call and
            // not kept.
            return siteTempaltePropertyDifferences;
        }

        /// <summary>
        /// Get all live different properties.
        /// </summary>
        public static List<String> GetLiveDifference(this AllSiteTemplateViewModel templateSource, AllSiteTemplateViewModel templateDestination)
        {
            // Unlike GetDifference, this ignores siteTemplatesSelectedProperties and always tests
            // the same thirteen properties, leaving out ID, ImageUrl and UserLicensingId, so its
            // result does not depend on any selection. Its labels match GetDifference's full
            // branch. Example: models that differ only in ID and Title give ["Title"] here, but
            // ["ID", "Title"] from GetDifference with no list set.
            List<string> siteTempaltePropertyDifferences = new List<string>();

            // Null arguments are not checked; a null source or destination throws
            // NullReferenceException on this first comparison.
            if (templateSource.AllowGlobalFeaturesAssociation != templateDestination.AllowGlobalFeaturesAssociation)
            {
                siteTempaltePropertyDifferences.Add("Allow global features association");
            }

            if (templateSource.CompatibilityLevel != templateDestination.CompatibilityLevel)
            {
                siteTempaltePropertyDifferences.Add("Compatibility level");
            }
            if (templateSource.DisplayCategory != templateDestination.DisplayCategory)
            {
                siteTempaltePropertyDifferences.Add("Display category");
            }           

            if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
            {
                siteTempaltePropertyDifferences.Add("Is custom template");
            }
            if (templateSource.IsFarmWideTemplate != templateDestination.IsFarmWideTemplate)
            {
                siteTempaltePropertyDifferences.Add("Is farm wide template");
            }
            if (templateSource.IsHidden != templateDestination.IsHidden)
            {
                siteTempaltePropertyDifferences.Add("Is Hidden");
            }
            if (templateSource.IsRootWebonly != templateDestination.IsRootWebonly)
            {
                siteTempaltePropertyDifferences.Add("Is Root Web only");
            }
            if (templateSource.IssubwebOnly != templateDestination.IssubwebOnly)
            {
                siteTempaltePropertyDifferences.Add("Is Sub Web only");
            }
            if (templateSource.LCID != templateDestination.LCID)
            {
                siteTempaltePropertyDifferences.Add("LCID");
            }
            if (templateSource.Name != templateDestination.Name)
            {
                siteTempaltePropertyDifferences.Add("Name");
            }
            if (templateSource.SupportsMultipleUI != templateDestination.SupportsMultipleUI)
            {
                siteTempaltePropertyDifferences.Add("Supports multiple UI");
            }
            if (templateSource.Title != templateDestination.Title)
            {
                siteTempaltePropertyDifferences.Add("Title");
            }

            if (templateSource.VisibilityFeatureDependencyId != templateDestination.VisibilityFeatureDependencyId)
            {
                siteTempaltePropertyDifferences.Add("Visibility feature dependency ID");
            }

            // A new list is built on each call; it is empty when all thirteen tested properties
            // match.
            return siteTempaltePropertyDifferences;
        }

        /// <summary>
        /// Callback type that takes one site template view model and returns nothing; callers refer
        /// to it through AllSiteTemplateViewModelExtension.
        /// </summary>
        public delegate void AllSiteTemplateViewModelCallback(AllSiteTemplateViewModel templateSource);

        #endregion Methods
    }
}
