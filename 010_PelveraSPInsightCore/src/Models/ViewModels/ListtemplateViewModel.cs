using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// A custom list template of a site collection, as shown and compared in the reports.
    /// </summary>
    public class ListtemplateViewModel
    {
        public ListtemplateViewModel(ListTemplate listtemp)
        {
            try
            {
                Name = listtemp.Name;
                AllowFolderCreation = listtemp.AllowFolderCreation;
                BaseType = listtemp.BaseType;
                CategoryType = listtemp.CategoryType;
                DocumentTemplate = listtemp.DocumentTemplate;
                EditPage = listtemp.EditPage;
                FeatureID = listtemp.FeatureID.ToString();
                Hidden = listtemp.Hidden;
                ImageUrl = listtemp.ImageUrl;
                InternalName = listtemp.InternalName;
                IsCustomTemplate = listtemp.IsCustomTemplate.ToString();
                NewPage = listtemp.NewPage;
                OnQuickLaunch = listtemp.OnQuickLaunch;
                Type = listtemp.Type;
                Unique = listtemp.Unique;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ListtemplateViewModel", "ListtemplateViewModel", ex);
            }
        }
        public string Name { get; set; }
        [DisplayName("Allow folder creation")]
        public string AllowFolderCreation { get; set; }
        [DisplayName("Base type")]
        public string BaseType { get; set; }
        [DisplayName("Category type")]
        public string CategoryType { get; set; }
        [DisplayName("Document template")]
        public string DocumentTemplate { get; set; }
        [DisplayName("Edit page")]
        public string EditPage { get; set; }
        [DisplayName("Feature ID")]
        public string FeatureID { get; set; }
        public string Hidden { get; set; }
        [DisplayName("Image URL")]
        public string ImageUrl { get; set; }
        [DisplayName("Internal name")]
        public string InternalName { get; set; }
        [DisplayName("Is custom template")]
        public string IsCustomTemplate { get; set; }
        [DisplayName("New page")]
        public string NewPage { get; set; }
        [DisplayName("On quick launch")]
        public string OnQuickLaunch { get; set; }
        public string Type { get; set; }
        public string Unique { get; set; }
        public static List<string> listTemplatesSelectedProperties = null;
    }
}
