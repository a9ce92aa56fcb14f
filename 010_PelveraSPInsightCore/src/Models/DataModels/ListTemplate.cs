using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    /// <summary>
    /// A custom list template of a scanned site collection.
    /// </summary>
    public partial class ListTemplate
    {
        [Key]
        public int uniqueId { get; set; }
        public int JobId { get; set; }
        public string AllowFolderCreation { get; set; }
        public string BaseType { get; set; }
        public string CategoryType { get; set; }
        public string DocumentTemplate { get; set; }
        public string EditPage { get; set; }
        public Guid FeatureID { get; set; }
        public string Hidden { get; set; }
        public string ImageUrl { get; set; }
        public string InternalName { get; set; }
        public bool IsCustomTemplate { get; set; }
        public string Name { get; set; }
        public string NewPage { get; set; }
        public string OnQuickLaunch { get; set; }
        public string Type { get; set; }
        public string Unique { get; set; }

        public virtual SiteCollection SiteCollection { get; set; }
    }
}
