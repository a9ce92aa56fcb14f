// Stand-in for SharePoint's server object model (Microsoft.SharePoint.Administration): feature
// definitions installed in the in-memory farm.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Microsoft.SharePoint.Administration
{
    public partial class SPFeatureDefinition : SPPersistedObject
    {
        public SPFeatureDefinition() { ActivationDependencies = new SPFeatureDependencyCollection(); Version = new Version(1, 0, 0, 0); Properties2 = new SPFeaturePropertyCollection(); }
        public SPFeatureDefinition(Guid id, string name, SPFeatureScope scope) : this() { Id = id; Name = name; DisplayName = name; Scope = scope; }
        public SPFeatureScope Scope { get; set; }
        public Version Version { get; set; }
        public bool Hidden { get; set; }
        public bool ActivateOnDefault { get; set; }
        public bool AlwaysForceInstall { get; set; }
        public bool AutoActivateInCentralAdmin { get; set; }
        public bool RequireResources { get; set; }
        public string RootDirectory { get; set; }
        public Guid SolutionId { get; set; }
        public string ReceiverAssembly { get; set; }
        public string ReceiverClass { get; set; }
        public int CompatibilityLevel { get; set; }
        public string UIVersion { get; set; }
        public SPFeatureDependencyCollection ActivationDependencies { get; private set; }
        internal SPFeaturePropertyCollection Properties2 { get; private set; }
        public string GetTitle(CultureInfo culture) { return DisplayName; }
        public string GetDescription(CultureInfo culture) { return Description ?? ""; }
        public string Description { get; set; }
        public string DefaultResourceFile { get; set; } = "core";
        public string Title { get { return DisplayName; } }
    }

    public partial class SPFeatureDefinitionCollection : Microsoft.SharePoint.SPTypedCollection<SPFeatureDefinition>
    {
        public SPFeatureDefinition this[Guid featureId] { get { return Find(f => f.Id == featureId); } }
        public SPFeatureDefinition this[string name] { get { return Find(f => Same(f.Name, name) || Same(f.DisplayName, name)); } }
        public SPFeatureDefinition Add(SPFeatureDefinition definition) { return AddItem(definition); }
        public void Remove(Guid featureId) { SPFeatureDefinition f = this[featureId]; if (f != null) RemoveItem(f); }
    }

}

namespace Microsoft.SharePoint
{
    public partial class SPFeatureDependency
    {
        public SPFeatureDependency(Guid featureId) { FeatureId = featureId; }
        public Guid FeatureId { get; private set; }
        public Version MinimumVersion { get; set; }
    }

    public partial class SPFeatureDependencyCollection : SPStoreCollection<SPFeatureDependency>
    {
        public void Add(SPFeatureDependency dependency) { AddItem(dependency); }
    }
}
