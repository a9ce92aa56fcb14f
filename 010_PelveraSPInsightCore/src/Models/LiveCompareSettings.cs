using System;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core;

#pragma warning disable 1591

namespace Pelvera.SPInsight.Core.Models
{
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true)]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://schemas.pelvera.com/GenC2/LiveCompareSettings/", IsNullable=false)]
    public class LiveCompareSettings : TaskBase, IDisposable
    {
        /// <summary>
        /// Two site slots by default. Each slot's isSource flag marks which side is the comparison
        /// source.
        /// </summary>
        private LiveCompareSettingsSite[] siteDetailsField = new LiveCompareSettingsSite[2];
        [XmlElement]
        public ScheduleDetails ScheduleInfo = new ScheduleDetails();
        private string categoryField = string.Empty;

        private string descriptionField = string.Empty;

        /// <summary>
        /// XmlSerializer needs a public parameterless constructor. Settings built through it have
        /// no task name until deserialization fills one in.
        /// </summary>
        public LiveCompareSettings()
            : base("", "")
        {
        }
        internal LiveCompareSettings(string taskName, string taskType)
            : base(taskName, taskType)
        {
        }
        internal LiveCompareSettings( string taskName, string taskType, string taskSettingsPath)
            : base(taskName, taskType)
        {
            this.TaskSettingsPath = taskSettingsPath;
        }
        /// <summary>
        /// An empty taskName creates new settings. Any other name loads Details.XML from the shared
        /// tasks folder, which may give null, and then loads the schedule through Read.
        /// </summary>
        public static LiveCompareSettings CreateInstance(string taskName, string taskType)
        {
            if (taskName != "")
            {
                LiveCompareSettings settings = XmlSerializationManager<LiveCompareSettings>.Deserialize(TaskBase.GetTaskSettingsFile(taskName));
                if (settings != null)
                {
                    settings.Read();
                }
                return settings;
            }
            else
            {
                return new LiveCompareSettings(taskName, taskType);
            }
        }
        /// <summary>
        /// Same as the two-argument overload, but for a task folder outside the shared tasks
        /// folder. The path is reapplied after loading because it is not serialized.
        /// </summary>
        public static LiveCompareSettings CreateInstance(string taskName, string taskType, string taskSettingsPath)
        {
            if (taskName != "")
            {
                LiveCompareSettings settings = XmlSerializationManager<LiveCompareSettings>.Deserialize(TaskBase.GetTaskSettingsFile(taskName, taskSettingsPath));
                if (settings != null)
                {
                    settings.TaskSettingsPath = taskSettingsPath;
                    settings.Read();
                }
                return settings;
            }
            else
            {
                return new LiveCompareSettings(taskName, taskType, taskSettingsPath);
            }
        }

        /// <summary>
        /// The base save runs first so the task folder exists and the schedule is stored.
        /// Details.XML is not written if that fails.
        /// </summary>
        public override bool Save()
        {
            if (!base.Save())
            {
                return false;
            }
            
            XmlSerializationManager<LiveCompareSettings>.Serialize(this, TaskSettingsFile);
            return true;
        }

        [System.Xml.Serialization.XmlArrayItemAttribute("Site", IsNullable=false)]
        public LiveCompareSettingsSite[] SiteDetails
        {
            get
            {
                return this.siteDetailsField;
            }
            set
            {
                this.siteDetailsField = value;
            }
        }
        [System.Xml.Serialization.XmlAttribute()]
        public string Category
        {
            get
            {
                return this.categoryField;
            }
            set
            {
                this.categoryField = value;
            }
        }

        [System.Xml.Serialization.XmlAttribute()]
        public string Description
        {
            get
            {
                return this.descriptionField;
            }
            set
            {
                this.descriptionField = value;
            }
        }

        public void Dispose()
        {
        }
    }

    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    public class LiveCompareSettingsSite
    {

        private LiveCompareSettingsSiteSourceAgent sourceAgentField = new LiveCompareSettingsSiteSourceAgent();

        private LiveCompareSettingsSiteSourceSite sourceSiteField = new LiveCompareSettingsSiteSourceSite();
        private LiveCompareSettingsSiteInventoryCustomization inventoryCustomizationField = new LiveCompareSettingsSiteInventoryCustomization();
        private bool isSourceField;

        public LiveCompareSettingsSiteSourceAgent SourceAgent
        {
            get
            {
                return this.sourceAgentField;
            }
            set
            {
                this.sourceAgentField = value;
            }
        }

        public LiveCompareSettingsSiteSourceSite SourceSite
        {
            get
            {
                return this.sourceSiteField;
            }
            set
            {
                this.sourceSiteField = value;
            }
        }
        public LiveCompareSettingsSiteInventoryCustomization InventoryCustomization
        {
            get
            {
                return this.inventoryCustomizationField;
            }
            set
            {
                this.inventoryCustomizationField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool isSource
        {
            get
            {
                return this.isSourceField;
            }
            set
            {
                this.isSourceField = value;
            }
        }
    }

    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType = true)]
    public class LiveCompareSettingsSiteSourceAgent
    {

        private string agentNameField = string.Empty;

        private string agentPortNumberField = string.Empty;

        /// <summary>
        /// New agents connect as the logged-on user by default.
        /// </summary>
        private bool useCurrentlyLoggedOnUserField = true;

        private bool saveCredentialsField;

        private string domainUserNameField = string.Empty;

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string AgentName
        {
            get
            {
                return this.agentNameField;
            }
            set
            {
                this.agentNameField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string AgentPortNumber
        {
            get
            {
                return this.agentPortNumberField;
            }
            set
            {
                this.agentPortNumberField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool UseCurrentlyLoggedOnUser
        {
            get
            {
                return this.useCurrentlyLoggedOnUserField;
            }
            set
            {
                this.useCurrentlyLoggedOnUserField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool SaveCredentials
        {
            get
            {
                return this.saveCredentialsField;
            }
            set
            {
                this.saveCredentialsField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string DomainUserName
        {
            get
            {
                return this.domainUserNameField;
            }
            set
            {
                this.domainUserNameField = value;
            }
        }
    }
}
