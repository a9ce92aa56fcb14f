/*
 * Presents one farm feature: its name, folder name, description, dependency information, hidden
 * flag and version. The constructor assigns the six values unchanged. Hidden and version are
 * strings, so they show whatever text the source holds rather than a parsed bool or version
 * number.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models.DataModels.AuditReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.AuditReports
{
    public class ReportFarmFeaturesView
    {
        public ReportFarmFeaturesView(ReportFarmFeatures FarmFeature)
        {
            try
            {
                // A null row leaves all six properties null, as every one is a string.
                if (FarmFeature != null)
                {
                    feature_Name = FarmFeature.feature_Name;
                    feature_Folder_Name = FarmFeature.feature_Folder_Name;
                    description = FarmFeature.description;
                    action_Dependency_Feature = FarmFeature.action_Dependency_Feature;
                    hidden = FarmFeature.hidden;
                    version = FarmFeature.version;
                }
            }
            catch (Exception)
            {
            }
        }
        
        [DisplayName("Feature Name")]
        public string feature_Name { get; set; }
        [DisplayName("Feature Folder Name")]
        public string feature_Folder_Name { get; set; }
        [DisplayName("Description")]
        public string description { get; set; }
        [DisplayName("Action Dependency Feature")]
        public string action_Dependency_Feature { get; set; }
        [DisplayName("Hidden")]
        public string hidden { get; set; }
        [DisplayName("Version")]
        public string version { get; set; }
    }
}
