/*
 * Wraps either a site-scoped or a web-application-scoped feature data model in one view type with
 * the same fourteen labelled properties, then compares two such views. The two constructors copy
 * identical property sets from different source types, so a property added to one must also be
 * added to the other. GetDifference checks the static list siteFeatureSelectedProperties, which
 * every instance and caller share. When that list is set, only the properties it names are
 * compared; when it is null, all fourteen are. Because the lists are static, a value set for one
 * comparison stays in force for every later call until it is reassigned.
 */
using Pelvera.SPInsight.Core.Models.DataModels;
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class FeatureViewModel
    {
        /// <summary>
        /// A null feature is skipped without logging and leaves every property null. Any other
        /// failure during copying is caught and logged under the SiteFeatures label, and the
        /// properties assigned before the failure are kept.
        /// </summary>
        public FeatureViewModel(Pelvera.SPInsight.Core.Models.DataModels.SiteFeature feature)
        {
            try
            {
                if (feature != null)
                {
                    this.Name = feature.Name;
                    this.ActivationDependencyFeature = feature.ActivationDependencyFeature;
                    this.ActivateOnDefault = feature.ActivateOnDefault;
                    this.AlwaysForceInstall = feature.AlwaysForceInstall;
                    this.AutoActivateInCentralAdmin = feature.AutoActivateInCentralAdmin;
                    this.CompatibilityLevel = feature.CompatibilityLevel;
                    this.DefaultResourceFile = feature.DefaultResourceFile;
                    this.Description = feature.Description;
                    this.DisplayName = feature.DisplayName;
                    this.FolderName = feature.FolderName;
                    this.Hidden = feature.Hidden;
                    this.Scope = feature.Scope;
                    this.Status = feature.Status;
                    this.Version = feature.Version;
                }
            }
            catch (Exception ex)
            {
                // The second string records which overload failed, because both constructors log
                // under the same class name.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FeatureViewModel", "FeatureViewModel(SiteFeatures)", ex);
            }
        }

        /// <summary>
        /// Unlike the site overload, this one has no null check. A null feature throws on the first
        /// read, the exception is caught and logged with the WebapplicationFeature label, and every
        /// property is left null.
        /// </summary>
        public FeatureViewModel(Pelvera.SPInsight.Core.Models.DataModels.WebApplicationFeature feature)
        {
            try
            {
                this.Name = feature.Name;
                this.ActivationDependencyFeature = feature.ActivationDependencyFeature;
                this.ActivateOnDefault = feature.ActivateOnDefault;
                this.AlwaysForceInstall = feature.AlwaysForceInstall;
                this.AutoActivateInCentralAdmin = feature.AutoActivateInCentralAdmin;
                this.CompatibilityLevel = feature.CompatibilityLevel;
                this.DefaultResourceFile = feature.DefaultResourceFile;
                this.Description = feature.Description;
                this.DisplayName = feature.DisplayName;
                this.FolderName = feature.FolderName;
                this.Hidden = feature.Hidden;
                this.Scope = feature.Scope;
                this.Status = feature.Status;
                this.Version = feature.Version;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FeatureViewModel", "FeatureViewModel(WebapplicationFeature)", ex);
            }
        }

        public string Name { get; set; }

        [System.ComponentModel.DisplayName("Display name")]
        public string DisplayName { get; set; }

        public string Description { get; set; }

        [System.ComponentModel.DisplayName("Activate on default")]
        public string ActivateOnDefault { get; set; }

        [System.ComponentModel.DisplayName("Always force install")]
        public string AlwaysForceInstall { get; set; }

        [System.ComponentModel.DisplayName("Activation dependency features")]
        public string ActivationDependencyFeature { get; set; }

        [System.ComponentModel.DisplayName("Auto activate in central admin")]
        public string AutoActivateInCentralAdmin { get; set; }

        [System.ComponentModel.DisplayName("Compatibility level")]
        public string CompatibilityLevel { get; set; }

        [System.ComponentModel.DisplayName("Default resource file")]
        public string DefaultResourceFile { get; set; }

        [System.ComponentModel.DisplayName("Folder name")]
        public string FolderName { get; set; }

        public string Hidden { get; set; }

        public string Scope { get; set; }

        public string Status { get; set; }

        public string Version { get; set; }

        /// <summary>
        /// This field is static, so one list is shared by all FeatureViewModel instances and
        /// persists across calls. It starts as null, which tells GetDifference to compare every
        /// property. Its entries are property names such as "FolderName", not display labels.
        /// </summary>
        public static List<string> siteFeatureSelectedProperties;

        /// <summary>
        /// Also static and starting as null. The comparison below reads
        /// siteFeatureSelectedProperties, not this list.
        /// </summary>
        public static List<string> WebAppFeatureSelectedProperties;
    }

    public static class FeatureViewModelExtension
    {
        public delegate void FeatureViewModelExtensionCallback(FeatureViewModel FeatureSource);

        /// <summary>
        /// The same filter applies whichever constructor built the two views, because the method
        /// reads only siteFeatureSelectedProperties. For example, suppose that list holds "Status"
        /// and "Version" and the views differ in Status, Hidden and Version: the result is Status,
        /// then Version, and Hidden is skipped. If the list is set but empty, nothing is compared
        /// and the result is empty. Both arguments must be non-null.
        /// </summary>
        public static List<string> GetDifference(this FeatureViewModel FeatureOrigin, FeatureViewModel FeatureDestination)
        {
            List<string> nameOfDifferences = new List<string>();

            // Null means no selection has been made. Any non-null list, even an empty one,
            // switches to the filtered branch.
            if (FeatureViewModel.siteFeatureSelectedProperties != null)
            {
                // Each check tests for the property name in the filter and emits the property's
                // display label, here "Activate on default". For most properties the two strings
                // differ, so an edit must keep both in step with the DisplayName attributes.
                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("ActivateOnDefault") == true && FeatureOrigin.ActivateOnDefault != FeatureDestination.ActivateOnDefault)
                    nameOfDifferences.Add("Activate on default");

                // The label here is plural, "Activation dependency features", while the filter
                // entry is the singular property name.
                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("ActivationDependencyFeature") == true && FeatureOrigin.ActivationDependencyFeature != FeatureDestination.ActivationDependencyFeature)
                    nameOfDifferences.Add("Activation dependency features");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("AlwaysForceInstall") == true && FeatureOrigin.AlwaysForceInstall != FeatureDestination.AlwaysForceInstall)
                    nameOfDifferences.Add("Always force install");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("AutoActivateInCentralAdmin") == true && FeatureOrigin.AutoActivateInCentralAdmin != FeatureDestination.AutoActivateInCentralAdmin)
                    nameOfDifferences.Add("Auto activate in central admin");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("CompatibilityLevel") == true && FeatureOrigin.CompatibilityLevel != FeatureDestination.CompatibilityLevel)
                    nameOfDifferences.Add("Compatibility level");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("DefaultResourceFile") == true && FeatureOrigin.DefaultResourceFile != FeatureDestination.DefaultResourceFile)
                    nameOfDifferences.Add("Default resource file");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Description") == true && FeatureOrigin.Description != FeatureDestination.Description)
                    nameOfDifferences.Add("Description");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("DisplayName") == true && FeatureOrigin.DisplayName != FeatureDestination.DisplayName)
                    nameOfDifferences.Add("Display name");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("FolderName") == true && FeatureOrigin.FolderName != FeatureDestination.FolderName)
                    nameOfDifferences.Add("Folder name");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Hidden") == true && FeatureOrigin.Hidden != FeatureDestination.Hidden)
                    nameOfDifferences.Add("Hidden");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Name") == true && FeatureOrigin.Name != FeatureDestination.Name)
                    nameOfDifferences.Add("Name");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Scope") == true && FeatureOrigin.Scope != FeatureDestination.Scope)
                    nameOfDifferences.Add("Scope");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Status") == true && FeatureOrigin.Status != FeatureDestination.Status)
                    nameOfDifferences.Add("Status");

                if (FeatureViewModel.siteFeatureSelectedProperties.Contains("Version") == true && FeatureOrigin.Version != FeatureDestination.Version)
                    nameOfDifferences.Add("Version");
            }
            else
            {
                // The unfiltered path runs the same fourteen checks in the same order and with the
                // same labels as the filtered one, so the two branches must be edited together.
                if (FeatureOrigin.ActivateOnDefault != FeatureDestination.ActivateOnDefault)
                    nameOfDifferences.Add("Activate on default");

                if (FeatureOrigin.ActivationDependencyFeature != FeatureDestination.ActivationDependencyFeature)
                    nameOfDifferences.Add("Activation dependency features");

                if (FeatureOrigin.AlwaysForceInstall != FeatureDestination.AlwaysForceInstall)
                    nameOfDifferences.Add("Always force install");

                if (FeatureOrigin.AutoActivateInCentralAdmin != FeatureDestination.AutoActivateInCentralAdmin)
                    nameOfDifferences.Add("Auto activate in central admin");

                if (FeatureOrigin.CompatibilityLevel != FeatureDestination.CompatibilityLevel)
                    nameOfDifferences.Add("Compatibility level");

                if (FeatureOrigin.DefaultResourceFile != FeatureDestination.DefaultResourceFile)
                    nameOfDifferences.Add("Default resource file");

                if (FeatureOrigin.Description != FeatureDestination.Description)
                    nameOfDifferences.Add("Description");

                if (FeatureOrigin.DisplayName != FeatureDestination.DisplayName)
                    nameOfDifferences.Add("Display name");

                if (FeatureOrigin.FolderName != FeatureDestination.FolderName)
                    nameOfDifferences.Add("Folder name");

                if (FeatureOrigin.Hidden != FeatureDestination.Hidden)
                    nameOfDifferences.Add("Hidden");

                if (FeatureOrigin.Name != FeatureDestination.Name)
                    nameOfDifferences.Add("Name");

                if (FeatureOrigin.Scope != FeatureDestination.Scope)
                    nameOfDifferences.Add("Scope");

                if (FeatureOrigin.Status != FeatureDestination.Status)
                    nameOfDifferences.Add("Status");

                if (FeatureOrigin.Version != FeatureDestination.Version)
                    nameOfDifferences.Add("Version");
            }

            // Labels appear in the fixed order of the checks, not in the order of the filter list.
            return nameOfDifferences;
        }
    }
}
