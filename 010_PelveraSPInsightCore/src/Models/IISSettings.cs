using System;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using System.Collections.Generic;
using System.Data.SqlClient;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;


namespace Pelvera.SPInsight.Core.Models
{
    #region CLASS IISSettings
    /// <summary>
    /// Summary description for IISSettings.
    /// </summary>
    [Serializable]
    [XmlType("IISSettings", Namespace = "http://schemas.pelvera.com/GenC2/configurationsettings/")]
    public class IISSettings
    {
        [XmlElement]
        public bool IsProgressAdded = false;

        /// <summary>
        /// One entry per front-end server, holding its IIS log path and the agent that reads it.
        /// </summary>
        [XmlElement]
        public List<IISSettingsClass> IISLogList = new List<IISSettingsClass>();

        #region Constructor
        /// <summary>
        /// _filePath is static and shared by every instance. Save overwrites it with the settings
        /// folder.
        /// </summary>
        public IISSettings(String filePath)
        {
            _filePath = filePath;
        }
        public IISSettings()
        {
           
        }
        //initialize with settings from file or with default settings.
        public static IISSettings CreateInstance(bool IsFirst) 
        {
            if (IsFirst == false)
            {
                IISSettings IISSettings = XmlSerializationManager<IISSettings>.Deserialize(TaskBase.GetIISLogFileInfo());
                return IISSettings;
            }
            else
            {
                return new IISSettings();
            }
        }
        #endregion Constructor

        #region Methods
        /// <summary>
        /// Saves all the settings to an xml file.
        /// </summary>
        /// <returns>Returns a flag indicating whether the settings have been 
        /// successfully saved to an xml file.</returns>
        public bool Save() 
        {
            _filePath = TaskManagerBase.SettingsFolderPath;
            if (Directory.Exists(_filePath) == false)
            {
                Directory.CreateDirectory(_filePath);
            }
            // The file is deleted before writing so the new content replaces it completely. A
            // failed delete is logged and writing continues.
            try
            {
                if (File.Exists(_filePath + "\\IISLogPathSettings.xml"))
                {
                    File.Delete(_filePath + "\\IISLogPathSettings.xml");
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("IISLogPathSettings", "Save", ex.Message);
            }
            XmlSerializationManager<IISSettings>.Serialize(this, _filePath + "\\IISLogPathSettings.xml");
            return true;
        }
        #endregion Methods

        #region Private Members

        public static string _filePath = "";

        #endregion Private Members

        #region Properties

        #endregion Properties


        #region CLASS IISSettingsClass
        /// <summary>
        /// Summary description for IISSettingsClass.
        /// </summary>
        [XmlType("IISSettingValue", Namespace = "http://schemas.pelvera.com/GenC2/sqlsettings/")]
        public class IISSettingsClass
        {
            public IISSettingsClass()
            {
            }

            [XmlAttribute]
            public string FrontEndServer = "";

            [XmlAttribute]
            public string IISPath = "";

            [XmlAttribute]
            public string AgentName = "";
        }

        #endregion


    }
    #endregion CLASS IISSettings
}
