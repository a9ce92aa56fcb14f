/*
 * Keeps a list of directory server connection entries and writes it to, or reads it from, an XML
 * file in the settings folder. CreateInstance either starts empty or loads a saved instance,
 * callers fill ADSettingsInfoList, and Save rewrites the file.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using Pelvera.SPInsight.Core.Models.IO;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    [Serializable()]
    [XmlType("DirectorySettings", Namespace = "http://schemas.pelvera.com/SPInsight/DirectorySettings/")]
    public class DirectorySettings
    {
        /// <summary>
        /// One directory server entry; each field becomes an XML attribute and starts as an empty
        /// string, so a new entry has no null members.
        /// </summary>
        [XmlType("DirectoryServerSettingsValue", Namespace = "http://schemas.pelvera.com/SPInsight/DirectoryServerSettings/")]
        public class DirectorySettingsClass
        {
            [XmlAttribute()]
            public string directoryServer = "";

            [XmlAttribute()]
            public string connectType = "";

            [XmlAttribute()]
            public string userName = "";

            [XmlAttribute()]
            public string AgentName = "";
        }

        [XmlElement]
        public List<DirectorySettingsClass> ADSettingsInfoList = new List<DirectorySettingsClass>();

        [XmlElement]
        public bool IsProgressAdded;
        
        /// <summary>
        /// Static, so every instance shares one path; the constructor sets it, but Save replaces it
        /// with the settings folder before writing.
        /// </summary>
        public static string _filePath = "";

        public DirectorySettings(string filePath)
        {
            _filePath = filePath;
        }

        public DirectorySettings()
        {

        }

        public static DirectorySettings CreateInstance(bool IsFirst)
        {
            // When IsFirst is false the saved instance is loaded from the location
            // TaskBase.GetDirectoryInfo gives and returned as it comes back; when true, nothing is
            // read and an empty instance is returned.
            if (!IsFirst)
            {
                DirectorySettings directorySettings = XmlSerializationManager<DirectorySettings>.Deserialize(TaskBase.GetDirectoryInfo());

                return directorySettings;
            }
            return new DirectorySettings();

        }


        public bool Save()
        {            
         _filePath = TaskManagerBase.SettingsFolderPath;            
                // Directory and File are qualified because System.IO is imported too, and an
                // unqualified name would be ambiguous.
                if (!Pelvera.SPInsight.Core.Models.IO.Directory.Exists(_filePath))
                {
                    Pelvera.SPInsight.Core.Models.IO.Directory.CreateDirectory(_filePath);
                }
                try
                {
                    // A failure to delete the old file is only logged, and Save goes on to
                    // serialize anyway.
                    if (Pelvera.SPInsight.Core.Models.IO.File.Exists(_filePath + "\\DirectoryServerSettings.xml"))
                    {
                        Pelvera.SPInsight.Core.Models.IO.File.Delete(_filePath + "\\DirectoryServerSettings.xml");
                    }

                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DirectorySettings", "Save", ex.Message);
                }
                // The path is joined with a literal backslash, so a folder of C:\Settings gives
                // C:\Settings\DirectoryServerSettings.xml; true is returned whenever this call and
                // the folder steps above do not throw.
                XmlSerializationManager<DirectorySettings>.Serialize(this, _filePath + "\\DirectoryServerSettings.xml");
                return true;
        }
    }
}
