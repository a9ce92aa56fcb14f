/*
 * Keeps a list of agent entries and moves it to and from an XML file. CreateInstance(false)
 * deserializes from the path TaskBase.GetAgentSettingsInfo() returns, while CreateInstance(true)
 * gives an empty list for first use. Save writes the list to AgentSettings.xml in
 * TaskManagerBase.SettingsFolderPath, creating the folder when absent and deleting any old file
 * first. _filePath is static, so every instance and both constructors share it, and each Save
 * overwrites it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using static Pelvera.Windows.Application.Logging.ErrorLog;


namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("AgentSettings", Namespace = "http://schemas.pelvera.example/GenC2/AgentSettings/")]
    public class AgentSettings
    {
        /// <summary>
        /// Shared across all instances; the path constructor sets it, but Save replaces it with the
        /// settings folder before use, so a constructor-supplied path never decides where Save
        /// writes.
        /// </summary>
        public static string _filePath = "";
        public AgentSettings(string filePath)           
        {
            _filePath = filePath;        
        }
        public AgentSettings()           
        {           
        }
        
        /// <summary>
        /// [XmlElement] writes each entry as its own repeated element directly under the root
        /// instead of inside a wrapper element.
        /// </summary>
        [XmlElement]
        public  List<AgentSettingsClass> contextList = new List<AgentSettingsClass>();     

        /// <summary>
        /// create instance of contexts from xml if it is not first time use or else return new empty object.
        /// </summary>
        /// <param name="IsFirst"></param>
        /// <returns></returns>
        public static AgentSettings CreateInstance(bool IsFirst)
        {
            if(!IsFirst)
            {
                // Whatever the serialization manager returns is passed straight back; no fallback
                // to an empty instance happens here.
                AgentSettings instance = XmlSerializationManager<AgentSettings>.Deserialize(TaskBase.GetAgentSettingsInfo());                
                return instance; 
            }
            else 
                return new AgentSettings();
        }

        /// <summary>
        /// Save Settings to xml File
        /// </summary>
        /// <returns></returns>
        public bool Save()
        {
            _filePath = TaskManagerBase.SettingsFolderPath;
            if (!Directory.Exists(_filePath))
            {
                Directory.CreateDirectory(_filePath);
            }

            // A failed delete is only logged; serialization still runs against the same path
            // afterward.
            try
            {
                if (File.Exists(_filePath + @"\AgentSettings.xml"))
                {
                    File.Delete(_filePath + @"\AgentSettings.xml");
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("AgentSettings", "Save", ex.Message);
            }
            XmlSerializationManager<AgentSettings>.Serialize(this, _filePath + @"\AgentSettings.xml");
            // True comes back whenever Serialize completes; an exception thrown by Serialize
            // reaches the caller instead.
            return true;
        }

        
        #region Nested Types

        /// <summary>
        /// Every field below is an XML attribute, so one agent becomes a single element with
        /// attributes; empty-string defaults keep text values non-null on a new entry. This type's
        /// XML namespace differs from the root's.
        /// </summary>
        [XmlType("AgentSettingsClass", Namespace = "http://schemas.pelvera.example/GenC2/sqlsettings/")]
        public class AgentSettingsClass
        {
            [XmlAttribute]
            public int Tag;
            [XmlAttribute] 
            public string Image="";
            [XmlAttribute]
            public string AgentName = "";         
            [XmlAttribute]
            public string AgentId = "";
            [XmlAttribute]
            public string FarmId = "";
            [XmlAttribute]
            public string SharePointVersion = "";
            [XmlAttribute]
            public int SettingsProgress = 0;
            [XmlAttribute]
            public string LicenseType = "";
            [XmlAttribute]
            public string AgentStatus = "";
            [XmlAttribute]
            public string Type = "";
            [XmlAttribute]
            public string Port = "";
            [XmlAttribute]
            public string CentralAdminUrl = "";
            [XmlAttribute]
            public string FarmType = "";           
            [XmlAttribute]
            public string Color = "";
            [XmlAttribute]
            public string StatusImage = "";
            [XmlAttribute]
            public string Parenthesis = "";
            /// <summary>The SQL Server instance the agent reported.</summary>
            [XmlAttribute]
            public string SQLServerInstance = "";
            /// <summary>The event the agent reported last, when its status is UnKnown.</summary>
            [XmlAttribute]
            public string eventname = "";
            /// <summary>The url of the site context the agent was connected to last.</summary>
            [XmlAttribute]
            public string ContextInfo = "";

}
        #endregion
    }
}
