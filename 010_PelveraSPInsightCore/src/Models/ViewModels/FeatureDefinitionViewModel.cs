/*
 * Turns a feature definition data model into a labelled view object and lists which properties
 * differ between two of them. The constructor copies fifteen values from
 * DataModels.FeatureDefinition inside a try block that logs failures. GetDifference compares all
 * sixteen declared properties with no filter and returns their display labels in alphabetical
 * order of property name. TypeName is the one property the constructor leaves unset.
 */
using Pelvera.SPInsight.Core.Models.DataModels;
using System;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class FeatureDefinitionViewModel
    {
        /// <summary>
        /// There is no null check here: a null featureDefinition throws on the first read, the
        /// exception is logged, and the object keeps its default values. A failure partway through
        /// keeps the properties already assigned and leaves the rest null. GetDifference then
        /// compares those nulls like any other value.
        /// </summary>
        public FeatureDefinitionViewModel(Pelvera.SPInsight.Core.Models.DataModels.FeatureDefinition featureDefinition)
        {
            try
            {
                this.Name = featureDefinition.Name;
                this.Id = featureDefinition.Id;
                this.ActivateOnDefault = featureDefinition.ActivateOnDefault;
                this.AlwaysForceInstall = featureDefinition.AlwaysForceInstall;
                this.AutoActivateInCentralAdmin = featureDefinition.AutoActivateInCentralAdmin;
                this.CompatibilityLevel = featureDefinition.CompatibilityLevel;
                this.DefaultResourceFile = featureDefinition.DefaultResourceFile;
                this.Description = featureDefinition.Description;
                this.DisplayName = featureDefinition.DisplayName;
                this.Hidden = featureDefinition.Hidden;
                this.ReceiverAssembly = featureDefinition.ReceiverAssembly;
                this.ReceiverClass = featureDefinition.ReceiverClass;
                this.Scope = featureDefinition.Scope;
                this.Status = featureDefinition.Status;
                this.Version = featureDefinition.Version;
            }
            catch (Exception ex)
            {
                // The two strings name the class and member for the log entry. The constructor
                // returns normally after logging, so the caller receives the partly filled object.
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FeatureDefinitionViewModel", "FeatureDefinitionViewModel", ex);
            }
        }

        [System.ComponentModel.DisplayName("Display name")]
        public string DisplayName { get; set; }

        public string Name { get; set; }

        public Guid Id { get; set; }

        [System.ComponentModel.DisplayName("Feature activated upon installation")]
        public string ActivateOnDefault { get; set; }

        [System.ComponentModel.DisplayName("Always force install")]
        public string AlwaysForceInstall { get; set; }

        [System.ComponentModel.DisplayName("Feature activated on the central administrative Website")]
        public string AutoActivateInCentralAdmin { get; set; }

        [System.ComponentModel.DisplayName("Compatibility level")]
        public string CompatibilityLevel { get; set; }

        [System.ComponentModel.DisplayName("Default resource file")]
        public string DefaultResourceFile { get; set; }


        public string Description { get; set; }

        public string Hidden { get; set; }

        [System.ComponentModel.DisplayName("Assembly handles events for this feature")]
        public string ReceiverAssembly { get; set; }

        [System.ComponentModel.DisplayName("Receiver class")]
        public string ReceiverClass { get; set; }

        public string Scope { get; set; }

        public string Status { get; set; }

        /// <summary>
        /// The constructor does not fill this property, so two instances built from data models
        /// both hold null here and compare equal unless a caller sets it.
        /// </summary>
        [System.ComponentModel.DisplayName("Type name")]
        public string TypeName { get; set; }

        public string Version { get; set; }
    }

    public static class FeatureDefinitionViewModelExtension
    {
        public delegate void FeatureDefinitionViewModelCallback(FeatureDefinitionViewModel featureSource);

        /// <summary>
        /// Each label matches the property's DisplayName attribute where there is one and the bare
        /// property name otherwise, so Id is reported as "Id" rather than "ID" as in the farm
        /// comparison. For example, two definitions that differ in Scope and Version give Scope,
        /// then Version, and identical inputs give an empty list. Both arguments must be non-null.
        /// </summary>
        public static System.Collections.Generic.List<string> GetDifference(this FeatureDefinitionViewModel featureOrigin, FeatureDefinitionViewModel featureDestination)
        {
            System.Collections.Generic.List<string> nameOfDifferences = new System.Collections.Generic.List<string>();

            if (featureOrigin.ActivateOnDefault != featureDestination.ActivateOnDefault)
                nameOfDifferences.Add("Feature activated upon installation");

            if (featureOrigin.AlwaysForceInstall != featureDestination.AlwaysForceInstall)
                nameOfDifferences.Add("Always force install");

            if (featureOrigin.AutoActivateInCentralAdmin != featureDestination.AutoActivateInCentralAdmin)
                nameOfDifferences.Add("Feature activated on the central administrative Website");

            if (featureOrigin.CompatibilityLevel != featureDestination.CompatibilityLevel)
                nameOfDifferences.Add("Compatibility level");

            if (featureOrigin.DefaultResourceFile != featureDestination.DefaultResourceFile)
                nameOfDifferences.Add("Default resource file");

            if (featureOrigin.Description != featureDestination.Description)
                nameOfDifferences.Add("Description");

            if (featureOrigin.DisplayName != featureDestination.DisplayName)
                nameOfDifferences.Add("Display name");

            if (featureOrigin.Hidden != featureDestination.Hidden)
                nameOfDifferences.Add("Hidden");

            // Id is a Guid, so != compares the identifier's value.
            if (featureOrigin.Id != featureDestination.Id)
                nameOfDifferences.Add("Id");

            if (featureOrigin.Name != featureDestination.Name)
                nameOfDifferences.Add("Name");

            if (featureOrigin.ReceiverAssembly != featureDestination.ReceiverAssembly)
                nameOfDifferences.Add("Assembly handles events for this feature");

            if (featureOrigin.ReceiverClass != featureDestination.ReceiverClass)
                nameOfDifferences.Add("Receiver class");

            if (featureOrigin.Scope != featureDestination.Scope)
                nameOfDifferences.Add("Scope");

            if (featureOrigin.Status != featureDestination.Status)
                nameOfDifferences.Add("Status");

            if (featureOrigin.TypeName != featureDestination.TypeName)
                nameOfDifferences.Add("Type name");

            if (featureOrigin.Version != featureDestination.Version)
                nameOfDifferences.Add("Version");

            return nameOfDifferences;
        }
    }
}
