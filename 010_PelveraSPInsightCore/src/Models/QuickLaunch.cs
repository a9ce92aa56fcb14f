/*
 * Persists one quick-launch connection entry (URL, authentication mode, user name, agent name and
 * port) as QuickLaunch.xml in the settings folder. CreateInstance either starts an empty object or
 * loads the saved one, and Save replaces the file on disk with the current contents.
 */
using System;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core.Models.IO;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    [Serializable]
    [XmlType("QuickLaunch",
    Namespace = "http://schemas.pelvera.com/GenC2/QuickLaunch/")]
    public class QuickLaunch
    {
        /// <summary>
        /// The field is static, so every instance shares it. Save overwrites it with the settings
        /// folder, so a path given to the constructor does not decide where Save writes.
        /// </summary>
        public static string _filePath = "";

        public QuickLaunch(string filePath)
        {
            _filePath = filePath;
        }

        public QuickLaunch()
        { }

        [XmlElement]
        public QuickLaunchClass quickLaunchList = new QuickLaunchClass();

        /// <summary>
        /// Passing true returns a fresh empty instance; passing false deserializes from the file
        /// info that TaskBase.GetQuickLaunchFileInfo supplies.
        /// </summary>
        public static QuickLaunch CreateInstance(bool isNeeded)
        {
            if (isNeeded)
            {
                return new QuickLaunch();
            }
            else
            {
                QuickLaunch _quickLaunch = XmlSerializationManager<QuickLaunch>.Deserialize(TaskBase.GetQuickLaunchFileInfo());
                return _quickLaunch;
            }
        }

        /// <summary>
        /// Creates the settings folder if needed, deletes the old file, and serializes afresh; a
        /// failed delete is only logged. It returns true on every path that finishes, while errors
        /// from folder creation or serialization are not caught here.
        /// </summary>
        public bool Save()
        {
            _filePath = Core.TaskManagerBase.SettingsFolderPath;
            if (!Directory.Exists(_filePath))
            {
                Directory.CreateDirectory(_filePath);
            }
            try
            {
                if (File.Exists(_filePath + "\\QuickLaunch.xml"))
                {
                    File.Delete(_filePath + "\\QuickLaunch.xml");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("QuickLaunch", "Save", ex.Message);
            }
            XmlSerializationManager<QuickLaunch>.Serialize(this, _filePath + "\\QuickLaunch.xml");
            return true;
        }

        [XmlType("QuickLaunch",
      Namespace = "http://schemas.pelvera.com/GenC2/sqlsettings/")]
        public class QuickLaunchClass
        {
            [XmlAttribute]
            public string Url = "";
            [XmlAttribute]
            public string authenticationMode = "";
            [XmlAttribute]
            public string userName = "";
            [XmlAttribute]
            public string AgentName = "";
            [XmlAttribute]
            public string PortNo = "";
        }
    }
}
