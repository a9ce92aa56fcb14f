/*
 * Wraps an AllListTemplate as a flat view model whose properties carry display captions, and
 * compares two such models property by property. The constructor copies values from the data
 * model. GetDifference, an extension method, returns readable labels for the properties whose
 * values differ. The static listTemplatesSelectedProperties decides which properties it checks.
 * That list is shared by every instance and caller, so it must be assigned before comparing and it
 * affects every later comparison until changed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class AllListTemplateViewModel
    {
        /// <summary>
        /// Holds property names, spelled exactly as the C# property names, that GetDifference
        /// should compare. List.Contains matches them case-sensitively, so "name" does not select
        /// Name, and unknown names are ignored. Null means compare all fifteen properties; an empty
        /// list means compare none and always return an empty result.
        /// </summary>
        public static List<string> listTemplatesSelectedProperties;

        /// <summary>
        /// Constructor of the AllListTemplateViewModel object.
        /// </summary>
        /// <param name="listTemplate">AllListTemplate DataModels.</param>
        public AllListTemplateViewModel(AllListTemplate listTemplate)
        {
            // A null listTemplate leaves every property at its default. Any exception while
            // copying is logged and swallowed, so the object is still constructed, with only the
            // properties assigned before the failure set.
            try
            {
                if (listTemplate != null)
                {
                    AllowFolderCreation = listTemplate.AllowFolderCreation;
                    BaseType = listTemplate.BaseType;
                    CategoryType = listTemplate.CategoryType;
                    DocumentTemplate = listTemplate.DocumentTemplate;
                    EditPage = listTemplate.EditPage;
                    Hidden = listTemplate.Hidden;
                    ImageUrl = listTemplate.ImageUrl;
                    InternalName = listTemplate.InternalName;
                    IsCustomTemplate = listTemplate.IsCustomTemplate;
                    Name = listTemplate.Name;
                    NewPage = listTemplate.NewPage;
                    OnQuickLaunch = listTemplate.OnQuickLaunch;
                    Type = listTemplate.Type;
                    Unique = listTemplate.Unique;
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AllListTemplateViewModel", "AllListTemplateViewModel", ex);
            }
        }

        #region Required Properties

        /// <summary>
        /// DisplayName supplies the caption that component-model consumers show instead of the
        /// property name. When no selection list is set, GetDifference returns exactly these
        /// captions as its labels.
        /// </summary>
        [DisplayName("Name")]
        public String Name { get; set; }

        #endregion Required Properties

        #region  Optional Properties

        [DisplayName("Allow Folder Creation")]
        public String AllowFolderCreation { get; set; }

        [DisplayName("Base Type")]
        public String BaseType { get; set; }

        [DisplayName("Category Type")]
        public string CategoryType { get; set; }

        [DisplayName("Document Template")]
        public string DocumentTemplate { get; set; }

        [DisplayName("Edit Page")]
        public string EditPage { get; set; }

        [DisplayName("Feature Id")]
        public Guid FeatureID { get; set; }

        [DisplayName("Hidden")]
        public string Hidden { get; set; }

        [DisplayName("Image Url")]
        public string ImageUrl { get; set; }

        [DisplayName("Internal Name")]
        public string InternalName { get; set; }

        [DisplayName("IsCustom Template")]
        public bool IsCustomTemplate { get; set; }

        [DisplayName("New Page")]
        public string NewPage { get; set; }

        [DisplayName("OnQuick Launch")]
        public string OnQuickLaunch { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Unique")]
        public string Unique { get; set; }

        #endregion  Optional Properties
    }

    public static class AllListTemplateViewModelExtension
    {
        #region Methods

        /// <summary>
        /// Tests each property in a fixed order and adds a label when source and destination
        /// differ. Strings compare by value with ==, so null and an empty string count as
        /// different. Neither argument is checked for null: a null one throws
        /// NullReferenceException at its first property read. That read never happens when an empty
        /// selection list skips every test.
        /// </summary>
        public static List<String> GetDifference(this AllListTemplateViewModel templateSource, AllListTemplateViewModel templateDestination)
        {
            List<string> siteTempaltePropertyDifferences = new List<string>();

            // With a selection list, only listed properties are tested, and the labels use wording
            // that differs from the DisplayName captions, such as "Allow folder creation", "Image
            // URL", "Feature ID" and "Type " with a trailing space. Example: with the list
            // {"Name", "Hidden"} and templates that differ in Name, Hidden and BaseType, the
            // result is ["Hidden", "Name"], because Hidden is tested before Name here.
            if (AllListTemplateViewModel.listTemplatesSelectedProperties != null)
            {
                // Each block does the same two steps: check that the name is selected, then read
                // and compare that one property. Adding a property means adding a block to both
                // branches and, if it should be filled, an assignment in the constructor.
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("AllowFolderCreation"))
                {
                    if (templateSource.AllowFolderCreation != templateDestination.AllowFolderCreation)
                    {
                        siteTempaltePropertyDifferences.Add("Allow folder creation");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("BaseType"))
                {
                    if (templateSource.BaseType != templateDestination.BaseType)
                    {
                        siteTempaltePropertyDifferences.Add("Base type");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("CategoryType"))
                {
                    if (templateSource.CategoryType != templateDestination.CategoryType)
                    {
                        siteTempaltePropertyDifferences.Add("Category type");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("DocumentTemplate"))
                {
                    if (templateSource.DocumentTemplate != templateDestination.DocumentTemplate)
                    {
                        siteTempaltePropertyDifferences.Add("Document template");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("EditPage"))
                {
                    if (templateSource.EditPage != templateDestination.EditPage)
                    {
                        siteTempaltePropertyDifferences.Add("Edit page");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("FeatureID"))
                {
                    // FeatureID is a Guid, so this compares the two values as Guids, not as text.
                    if (templateSource.FeatureID != templateDestination.FeatureID)
                    {
                        siteTempaltePropertyDifferences.Add("Feature ID");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("Hidden"))
                {
                    if (templateSource.Hidden != templateDestination.Hidden)
                    {
                        siteTempaltePropertyDifferences.Add("Hidden");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("ImageUrl"))
                {
                    if (templateSource.ImageUrl != templateDestination.ImageUrl)
                    {
                        siteTempaltePropertyDifferences.Add("Image URL");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("InternalName"))
                {
                    if (templateSource.InternalName != templateDestination.InternalName)
                    {
                        siteTempaltePropertyDifferences.Add("Internal name");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("IsCustomTemplate"))
                {
                    // IsCustomTemplate is the only bool property here, so this compares true
                    // against false directly.
                    if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                    {
                        siteTempaltePropertyDifferences.Add("Is Custom template");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("Name"))
                {
                    if (templateSource.Name != templateDestination.Name)
                    {
                        siteTempaltePropertyDifferences.Add("Name");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("NewPage"))
                {
                    if (templateSource.NewPage != templateDestination.NewPage)
                    {
                        siteTempaltePropertyDifferences.Add("New page");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("OnQuickLaunch"))
                {
                    if (templateSource.OnQuickLaunch != templateDestination.OnQuickLaunch)
                    {
                        siteTempaltePropertyDifferences.Add("OnQuick Launch");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("Type"))
                {
                    if (templateSource.Type != templateDestination.Type)
                    {
                        siteTempaltePropertyDifferences.Add("Type ");
                    }
                }
                if (AllListTemplateViewModel.listTemplatesSelectedProperties.Contains("Unique"))
                {
                    if (templateSource.Unique != templateDestination.Unique)
                    {
                        siteTempaltePropertyDifferences.Add("Unique");
                    }
                }
            }
            else
            {
                // With no selection list, every property is tested, Name first, and each label
                // equals the property's DisplayName caption. The same difference therefore reads
                // "Allow Folder Creation" here but "Allow folder creation" when a list selects it,
                // so callers that match labels as text must allow for both spellings.
                if (templateSource.Name != templateDestination.Name)
                {
                    siteTempaltePropertyDifferences.Add("Name");
                }
                if (templateSource.AllowFolderCreation != templateDestination.AllowFolderCreation)
                {
                    siteTempaltePropertyDifferences.Add("Allow Folder Creation");
                }
                if (templateSource.BaseType != templateDestination.BaseType)
                {
                    siteTempaltePropertyDifferences.Add("Base Type");
                }
                if (templateSource.CategoryType != templateDestination.CategoryType)
                {
                    siteTempaltePropertyDifferences.Add("Category Type");
                }
                if (templateSource.DocumentTemplate != templateDestination.DocumentTemplate)
                {
                    siteTempaltePropertyDifferences.Add("Document Template");
                }
                if (templateSource.EditPage != templateDestination.EditPage)
                {
                    siteTempaltePropertyDifferences.Add("Edit Page");
                }
                if (templateSource.FeatureID != templateDestination.FeatureID)
                {
                    siteTempaltePropertyDifferences.Add("Feature Id");
                }
                if (templateSource.Hidden != templateDestination.Hidden)
                {
                    siteTempaltePropertyDifferences.Add("Hidden");
                }
                if (templateSource.ImageUrl != templateDestination.ImageUrl)
                {
                    siteTempaltePropertyDifferences.Add("Image Url");
                }
                if (templateSource.InternalName != templateDestination.InternalName)
                {
                    siteTempaltePropertyDifferences.Add("Internal Name");
                }
                if (templateSource.IsCustomTemplate != templateDestination.IsCustomTemplate)
                {
                    siteTempaltePropertyDifferences.Add("IsCustom Template");
                }
                if (templateSource.NewPage != templateDestination.NewPage)
                {
                    siteTempaltePropertyDifferences.Add("New Page");
                }
                if (templateSource.OnQuickLaunch != templateDestination.OnQuickLaunch)
                {
                    siteTempaltePropertyDifferences.Add("OnQuick Launch");
                }
                if (templateSource.Type != templateDestination.Type)
                {
                    siteTempaltePropertyDifferences.Add("Type");
                }
                if (templateSource.Unique != templateDestination.Unique)
                {
                    siteTempaltePropertyDifferences.Add("Unique");
                }
            }

            // Empty when nothing differs or nothing is selected; a new list is created on each
            // call and not kept.
            return siteTempaltePropertyDifferences;
        }

        /// <summary>
        /// Callback type that takes one view model and returns nothing. Because it is nested in
        /// this static class, callers refer to it as
        /// AllListTemplateViewModelExtension.AllListTemplateViewModelCallback.
        /// </summary>
        public delegate void AllListTemplateViewModelCallback(AllListTemplateViewModel templateSource);

        #endregion Methods
    }
}
