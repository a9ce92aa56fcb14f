/*
 * Stores a list of context entries, each with web URL, title, user and agent details, and persists
 * it as XML. CreateInstance(false) deserializes from the path TaskBase.GetContextFileInfo()
 * returns; CreateInstance(true) returns an empty list. Save writes ContextSettings.xml under
 * TaskManagerBase.SettingsFolderPath after creating the folder if needed and removing the old
 * file. The static _filePath is shared by all instances and reset by every Save.
 */
using static Pelvera.Windows.Application.Logging.ErrorLog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;


namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("CollectContext", Namespace = "http://schemas.pelvera.example/GenC2/configurationsettings/")]
    public class CollectContext
    {        
        /// <summary>
        /// Static, so a value set through the path constructor applies class-wide until the next
        /// Save overwrites it.
        /// </summary>
        public static string _filePath = "";
        public CollectContext(string filePath)           
        {
            _filePath = filePath;        
        }
        public CollectContext()           
        {           
        }
        
       [XmlElement]
       public List<CollectContextClass> contextList = new List<CollectContextClass>();     

        /// <summary>
        /// create instance of contexts from xml if it is not first time use or else return new empty object.
        /// </summary>
        /// <param name="IsFirst"></param>
        /// <returns></returns>
        public static CollectContext CreateInstance(bool IsFirst)
        {
            // Only the non-first case touches disk; the first-use case never reads a file, even
            // one that already exists.
            if(!IsFirst)
            {
                CollectContext instance = XmlSerializationManager<CollectContext>.Deserialize(TaskBase.GetContextFileInfo());                
                return instance; 
            }
            else 
                return new CollectContext();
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

            // A delete failure is logged and not rethrown, and the serialize step below still
            // runs.
            try
            {
                if (File.Exists(_filePath + @"\ContextSettings.xml"))
                {
                    File.Delete(_filePath + @"\ContextSettings.xml");
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISLogPathSettings", "Save", ex.Message);
            }
            XmlSerializationManager<CollectContext>.Serialize(this, _filePath + @"\ContextSettings.xml");
            return true;
        }

        #region Nested Types

        /// <summary>
        /// The XML type name differs from the C# class name; fields below are attributes, so each
        /// context is one element with attributes.
        /// </summary>
        [XmlType("CollectContextValue", Namespace = "http://schemas.pelvera.example/GenC2/sqlsettings/")]
        public class CollectContextClass
        {
            [XmlAttribute]
            public string webUrl = "";//Context Web Address
            [XmlAttribute]
            public string webTitle = "";  //webTitle of the context Address
            [XmlAttribute]
            public int authenticationMode = 0;  
            [XmlAttribute]
            public long userId = 0;
            [XmlAttribute]
            public string userName = "";
            [XmlAttribute]
            public int WebApplicationScopeUserId = 0;
            [XmlAttribute]
            public string WebApplicationScopeUserName = "";
            [XmlAttribute]
            public string Color="";
            [XmlAttribute]
            public string agentName = "";
            /// <summary>
            /// Defaults to false on new entries and round-trips through the XML as a boolean
            /// attribute.
            /// </summary>
            [XmlAttribute]
            public bool IsRecentlyConnected = false;

        }
        #endregion
    }
}
