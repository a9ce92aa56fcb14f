/*
 * Keeps a list of audit URL entries and persists it as XML. CreateInstance(false) deserializes
 * from TaskBase.GetAuditSettingsFile(), CreateInstance(true) returns an empty list, and Save
 * writes AuditSettings.xml in TaskManagerBase.SettingsFolderPath after creating the folder and
 * deleting any old file. The static _filePath is shared by all instances and overwritten by each
 * Save.
 */
using static Pelvera.Windows.Application.Logging.ErrorLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;


namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("AuditSettings", Namespace = "http://schemas.pelvera.example/GenC2/auditsettings/")]
    public class ContextAuditSettings
    {        
        public static string _filePath = "";
        public ContextAuditSettings(string filePath)           
        {
            _filePath = filePath;        
        }
        public ContextAuditSettings()           
        {           
        }
        
       /// <summary>
       /// Each entry serializes as a repeated element directly under the root, with no wrapper.
       /// </summary>
       [XmlElement]
       public List<AuditSetting> audit = new List<AuditSetting>();     

        /// <summary>
        /// create instance of contexts from xml if it is not first time use or else return new empty object.
        /// </summary>
        /// <param name="IsFirst"></param>
        /// <returns></returns>
        public static ContextAuditSettings CreateInstance(bool IsFirst)
        {
            if(!IsFirst)
            {
                ContextAuditSettings instance = XmlSerializationManager<ContextAuditSettings>.Deserialize(TaskBase.GetAuditSettingsFile());                
                return instance; 
            }
            else 
                return new ContextAuditSettings();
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

            // Delete errors are logged and swallowed; the write below still happens, and true
            // comes back unless it throws.
            try
            {
                if (File.Exists(_filePath + @"\AuditSettings.xml"))
                {
                    File.Delete(_filePath + @"\AuditSettings.xml");
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("ContextAuditSettings", "Save", ex.Message);
            }
            XmlSerializationManager<ContextAuditSettings>.Serialize(this, _filePath + @"\AuditSettings.xml");
            return true;
        }

        #region Nested Types

        /// <summary>
        /// The XML type names are swapped relative to the C# names: this nested class is typed
        /// ContextAuditSettings in XML, while the outer one is AuditSettings.
        /// </summary>
        [XmlType("ContextAuditSettings", Namespace = "http://schemas.pelvera.example/GenC2/auditsettings/")]
        public class AuditSetting
        {
            [XmlAttribute]
            public string Url = "";//Context Web Address
        }
        #endregion
    }
}
