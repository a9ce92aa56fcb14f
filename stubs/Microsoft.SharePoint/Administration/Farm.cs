// Stand-in for SharePoint's server object model (Microsoft.SharePoint.Administration): the farm,
// its servers, services and solutions, held in memory. SPFarm.Local is built by code (tests) or
// loaded at first use from the XML farm file named by the SPSTUB_FARM_FILE environment variable
// or the "SharePointFarmFile" appSetting (see FarmLoader.cs); without one the farm is empty.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.SharePoint.Administration
{
    public enum SPObjectStatus { Online = 0, Disabled = 1, Offline = 2, Unprovisioning = 3, Provisioning = 4, Upgrading = 5 }

    public partial class SPPersistedObject
    {
        public SPPersistedObject() { Id = Guid.NewGuid(); Properties = new Hashtable(); Status = SPObjectStatus.Online; }
        public SPPersistedObject(string name, SPPersistedObject parent) : this() { Name = name; Parent = parent; }
        public virtual Guid Id { get; set; }
        public virtual string Name { get; set; }
        public virtual string DisplayName { get { return displayName ?? Name; } set { displayName = value; } }
        string displayName;
        public virtual string TypeName { get { return GetType().FullName; } }
        public SPPersistedObject Parent { get; set; }
        public virtual SPFarm Farm { get { return SPFarm.Local; } }
        public Hashtable Properties { get; private set; }
        public SPObjectStatus Status { get; set; }
        public long Version { get; set; }
        public virtual void Update() { Version++; }
        public virtual void Update(bool ensure) { Update(); }
        public override string ToString() { return Name ?? base.ToString(); }
    }

    public partial class SPFarm : SPPersistedObject
    {
        static SPFarm local;
        static readonly object sync = new object();

        public SPFarm() : base("SharePoint_Config", null)
        {
            BuildVersion = new Version(16, 0, 4351, 1000);
            Servers = new SPServerCollection();
            Services = new SPServiceCollection(this);
            Solutions = new SPSolutionCollection();
            FeatureDefinitions = new SPFeatureDefinitionCollection();
            ContentService = new SPWebService(this);
            Services.AddItem(ContentService);
        }

        /// <summary>The farm of this machine: loaded at first use from the farm file, else empty.
        /// Tests may assign their own farm.</summary>
        public static SPFarm Local
        {
            get
            {
                lock (sync)
                {
                    if (local == null) local = FarmLoader.LoadFromSettings() ?? new SPFarm();
                    return local;
                }
            }
            set { lock (sync) local = value; }
        }

        public override SPFarm Farm { get { return this; } }
        public Version BuildVersion { get; set; }
        public SPServerCollection Servers { get; private set; }
        public SPServiceCollection Services { get; private set; }
        public SPSolutionCollection Solutions { get; private set; }
        public SPFeatureDefinitionCollection FeatureDefinitions { get; private set; }
        public SPWebService ContentService { get; private set; }
        public SPAdministrationWebApplication AdministrationWebApplication { get; set; }

        /// <summary>Every web application of the farm, central administration included.</summary>
        internal IEnumerable<SPWebApplication> AllWebApplications()
        {
            foreach (SPWebApplication app in ContentService.WebApplications) yield return app;
            if (AdministrationWebApplication != null) yield return AdministrationWebApplication;
        }

        internal IEnumerable<SPSite> AllSites()
        {
            return AllWebApplications().SelectMany(a => a.Sites.Items);
        }

        public T GetObject<T>(Guid id) where T : class
        {
            return GetObject(id) as T;
        }

        public SPPersistedObject GetObject(Guid id)
        {
            foreach (SPServer s in Servers) if (s.Id == id) return s;
            foreach (SPService s in Services) if (s.Id == id) return s;
            foreach (SPWebApplication a in AllWebApplications())
            {
                if (a.Id == id) return a;
                foreach (SPContentDatabase db in a.ContentDatabases) if (db.Id == id) return db;
            }
            return null;
        }
    }

    public enum SPServerRole { Invalid = 0, WebFrontEnd = 1, Application = 2, SingleServer = 3, SingleServerFarm = 4, DistributedCache = 5, WebFrontEndWithDistributedCache = 6, Search = 7, Custom = 8 }

    public partial class SPServer : SPPersistedObject
    {
        public SPServer() { ServiceInstances = new SPServiceInstanceCollection(); Role = SPServerRole.SingleServerFarm; }
        public SPServer(string name) : this() { Name = name; Address = name; }
        public static SPServer Local
        {
            get
            {
                SPFarm farm = SPFarm.Local;
                return farm.Servers.Find(s => SPServerCollection.Same(s.Name, Environment.MachineName)) ?? farm.Servers.Items.FirstOrDefault();
            }
        }
        public string Address { get; set; }
        public SPServerRole Role { get; set; }
        public SPServiceInstanceCollection ServiceInstances { get; private set; }
    }

    public partial class SPServerCollection : Microsoft.SharePoint.SPTypedCollection<SPServer>
    {
        public SPServer this[string name] { get { return FindOrThrow(s => Same(s.Name, name), name); } }
        public SPServer this[Guid id] { get { return FindOrThrow(s => s.Id == id, id.ToString()); } }
        public SPServer Add(SPServer server) { server.Parent = SPFarm.Local; return AddItem(server); }
    }

    public partial class SPService : SPPersistedObject
    {
        public SPService() { Instances = new SPServiceInstanceCollection(); JobDefinitions = new SPJobDefinitionCollection(); Applications = new SPServiceApplicationCollection(); }
        public SPService(string name, SPFarm farm) : this() { Name = name; Parent = farm; }
        public SPServiceInstanceCollection Instances { get; private set; }
        public SPJobDefinitionCollection JobDefinitions { get; private set; }
        public SPServiceApplicationCollection Applications { get; private set; }
        public bool Required { get; set; }
    }

    public partial class SPServiceCollection : Microsoft.SharePoint.SPTypedCollection<SPService>
    {
        readonly SPFarm farm;
        internal SPServiceCollection(SPFarm farm) { this.farm = farm; }
        public SPService this[string name] { get { return Find(s => Same(s.Name, name) || Same(s.TypeName, name)); } }
        public SPService this[Guid id] { get { return Find(s => s.Id == id); } }
        public T GetValue<T>() where T : SPService { return Items.OfType<T>().FirstOrDefault(); }
        public T GetValue<T>(string name) where T : SPService { return Items.OfType<T>().FirstOrDefault(s => Same(s.Name, name)); }
        public SPService Add(SPService service) { service.Parent = farm; return AddItem(service); }
    }

    public partial class SPServiceInstance : SPPersistedObject
    {
        public SPServiceInstance() { }
        public SPServiceInstance(string name, SPServer server, SPService service) : base(name, server) { Server = server; Service = service; }
        public SPServer Server { get; set; }
        public SPService Service { get; set; }
        public string TypeDisplayName { get; set; }
    }

    public partial class SPServiceInstanceCollection : Microsoft.SharePoint.SPTypedCollection<SPServiceInstance>
    {
        public SPServiceInstance this[Guid id] { get { return Find(s => s.Id == id); } }
        public SPServiceInstance Add(SPServiceInstance instance) { return AddItem(instance); }
    }

    public partial class SPServiceApplication : SPPersistedObject
    {
        public SPServiceApplication() { }
        public SPServiceApplication(string name) { Name = name; }
        public virtual string TypeDisplayName { get; set; }
        public SPService Service { get; set; }
    }

    public partial class SPServiceApplicationCollection : Microsoft.SharePoint.SPTypedCollection<SPServiceApplication>
    {
        public SPServiceApplication this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public SPServiceApplication this[Guid id] { get { return Find(s => s.Id == id); } }
        public SPServiceApplication Add(SPServiceApplication app) { return AddItem(app); }
    }

    public partial class SPJobDefinition : SPPersistedObject
    {
        public SPJobDefinition() { }
        public SPJobDefinition(string name) { Name = name; }
        public DateTime LastRunTime { get; set; }
        public bool IsDisabled { get; set; }
        public SPWebApplication WebApplication { get; set; }
        public SPService Service { get; set; }
        public SPServer Server { get; set; }
    }

    public partial class SPJobDefinitionCollection : Microsoft.SharePoint.SPTypedCollection<SPJobDefinition>
    {
        public SPJobDefinition this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public SPJobDefinition this[Guid id] { get { return Find(s => s.Id == id); } }
        public SPJobDefinition Add(SPJobDefinition job) { return AddItem(job); }
    }

    public partial class SPSolution : SPPersistedObject
    {
        public SPSolution() { DeployedWebApplications = new Collection<SPWebApplication>(); DeployedServers = new Collection<SPServer>(); }
        public SPSolution(string name) : this() { Name = name; SolutionId = Id; }
        public Guid SolutionId { get; set; }
        public bool Deployed { get; set; }
        public DateTime LastOperationEndTime { get; set; }
        public string LastOperationDetails { get; set; }
        public SPSolutionOperationResult LastOperationResult { get; set; }
        public SPSolutionDeploymentState DeploymentState { get; set; }
        public bool ContainsWebApplicationResource { get; set; }
        public bool ContainsGlobalAssembly { get; set; }
        public bool ContainsCasPolicy { get; set; }
        public Collection<SPWebApplication> DeployedWebApplications { get; private set; }
        public Collection<SPServer> DeployedServers { get; private set; }
    }

    public enum SPSolutionOperationResult { NoOperationPerformed = 0, DeploymentSucceeded = 1, DeploymentFailedFileCopy = 2, DeploymentFailedFeatureInstall = 3, DeploymentFailedCabExtraction = 4, DeploymentFailedCallout = 5, DeploymentWarningsOccurred = 6, RetractionSucceeded = 7, RetractionFailedCouldNotRemoveFile = 8, RetractionWarningsOccurred = 9, DeploymentSolutionValidationFailed = 10 }
    public enum SPSolutionDeploymentState { NotDeployed = 0, GlobalDeployed = 1, WebApplicationDeployed = 2, GlobalAndWebApplicationDeployed = 3 }

    public partial class SPSolutionCollection : Microsoft.SharePoint.SPTypedCollection<SPSolution>
    {
        public SPSolution this[string name] { get { return Find(s => Same(s.Name, name)); } }
        public SPSolution this[Guid id] { get { return Find(s => s.Id == id || s.SolutionId == id); } }
        public SPSolution Add(SPSolution solution) { return AddItem(solution); }
    }
}
