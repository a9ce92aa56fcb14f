/*
 * Groups SQL, delivery and directory-server settings plus an authentication mode, and moves them
 * to and from ConfigurationSettings.xml. Unlike the other settings classes here, both
 * CreateInstance(false) and Save build the path from the static _filePath, so the path constructor
 * must run before either. Save creates the folder when missing, deletes any old file, then
 * serializes. Each section field is initialized, so a new instance never has a null section.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("ConfigurationSettings", Namespace = "http://schemas.pelvera.example/GenC2/configurationsettings/")]
    public class ConfigurationSettings:IDisposable
    {
        /// <summary>
        /// Static and shared across instances; the last path given to the constructor is the one
        /// every later load and save uses.
        /// </summary>
        public static string _filePath = "";

        [XmlElement]
        public SQLSettings SourceSQL = new SQLSettings();

        [XmlElement]
        public DeliverySettings DeliveryOption = new DeliverySettings();

        [XmlElement]
        public DirectoryServerSettings ADSettings = new DirectoryServerSettings();

        /// <summary>
        /// Written as an attribute on the root; a new instance holds the enum's default zero value
        /// until set.
        /// </summary>
        [XmlAttribute]
        public Pelvera.SharePoint.Remoting.RequestManagement.SPAuthenticationMode AuthenticationMode;

        public ConfigurationSettings(string filePath)           
        {
            _filePath = filePath;        
        }
        public ConfigurationSettings()           
        {           
        }
       

        /// <summary>
        /// create instance of configuration setting from xml if it is not first time use or else return new empty object.
        /// </summary>
        /// <param name="IsFirst"></param>
        /// <returns></returns>
        public static ConfigurationSettings CreateInstance(bool IsFirst)
        {
            if(!IsFirst)
            {
                // Reads from _filePath, so it depends on an earlier ConfigurationSettings(path)
                // call in this process.
                ConfigurationSettings instance = XmlSerializationManager<ConfigurationSettings>.Deserialize(_filePath + @"\ConfigurationSettings.xml");                
                return instance; 
            }
            else 
                return new ConfigurationSettings();
        }

        /// <summary>
        /// Save Settings to xml File
        /// </summary>
        /// <returns></returns>
        public bool Save()
        {
            if (!Directory.Exists(_filePath))
            {
                Directory.CreateDirectory(_filePath);
            }

            // A delete failure is logged and the serialize below still runs; Save returns true
            // unless Serialize throws.
            try
            {
                if (File.Exists(_filePath + @"\ConfigurationSettings.xml"))
                {
                    File.Delete(_filePath + @"\ConfigurationSettings.xml");
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("ConfigurationSettings", "Save", ex.Message);
            }
            XmlSerializationManager<ConfigurationSettings>.Serialize(this, _filePath + @"\ConfigurationSettings.xml");
            return true;
        }

        #region IDisposable Members

        /// <summary>
        /// Empty body; implementing IDisposable lets callers wrap instances in using statements.
        /// </summary>
        public void Dispose()
        {
        }

        #endregion

        #region Nested Types

        [XmlType("SQLSettings", Namespace = "http://schemas.pelvera.example/GenC2/sqlsettings/")]
        public class SQLSettings
        {
            /// <summary>
            /// A display string, separate from the root AuthenticationMode enum.
            /// </summary>
            [XmlAttribute]
            public string AuthenticationMode = "Windows Authentication";

            [XmlAttribute]
            public bool SaveCredentials = false;            
            
            [XmlAttribute]
            public string Username = "";
            
            [XmlAttribute]
            public string DatabaseName = "";

            /// <summary>
            /// [XmlIgnore] keeps the password out of the XML file, so after a reload it is back to
            /// the empty default whatever SaveCredentials holds.
            /// </summary>
            [XmlIgnore]
            public string Password = "";

            [XmlAttribute]
            public string ServerName = "";

            /// <summary>
            /// Starts at DateTime.MinValue until a truncation date is assigned.
            /// </summary>
            [XmlAttribute]
            public DateTime LastTruncationDate = DateTime.MinValue;

            [XmlAttribute]
            public bool IsConnectionSucceeded = false;

            [XmlAttribute]
            public bool IsTruncationDisabled = false;

            [XmlAttribute]
            public int DaysSinceLastTruncation = 0;
            
        }
        #endregion


        #region Nested Types

        [XmlType("DeliverySettings", Namespace = "http://schemas.pelvera.example/GenC2/deliverysettings/")]
        public class DeliverySettings
        {
            [XmlAttribute]
            public string FileName = "";
            [XmlAttribute]
            public string ExportPath = "";
            [XmlAttribute]
            public bool IsExportNeeded = false;
            [XmlAttribute]
            public bool OpenAfterCompletion = false;
            [XmlAttribute]
            public bool TagTimeStamp = false;
            [XmlAttribute]
            public bool IsEmailNeeded = false;
            [XmlAttribute]
            public string EmailAddress = "";
            [XmlAttribute]
            public string SMTPServerName = "";
            
        }
        #endregion

        #region Nested Types

        /// <summary>
        /// Shares its XML namespace with DeliverySettings.
        /// </summary>
        [XmlType("DirectoryServerSettings", Namespace = "http://schemas.pelvera.example/GenC2/deliverysettings/")]
        public class DirectoryServerSettings
        {
            [XmlAttribute]
            public string ServerConnectOption = "Use currently logged on user";
            [XmlAttribute]
            public bool SaveCredentials = false;
            [XmlAttribute]
            public string Username = "";
            /// <summary>
            /// Like the SQL password, ignored by the serializer, so it is never saved or restored.
            /// </summary>
            [XmlIgnore]
            public string Password = "";
            [XmlAttribute]
            public string ADServerName = "";
           
        }
        #endregion
    }
}
