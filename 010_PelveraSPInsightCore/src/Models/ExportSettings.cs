using System;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using System.IO;
using Pelvera.Windows.Application.Logging;
using Pelvera.Windows.Application.Schedule;

namespace Pelvera.SPInsight.Core.Models
{
    #region CLASS ExportSettings
    /// <summary>
    /// Summary description for ExportSettings.
    /// </summary>
    [Serializable]
    [XmlType("ExportSettings", Namespace = "http://schemas.pelvera.com/GenC2/exportsettings/")]
    public class ExportSettings
    {
        [XmlElement]
        public ExportSetting exportSettings = new ExportSetting();
        #region Constructor
        /// <summary>
        /// _filePath is static, so setting it through this constructor changes it for every
        /// ExportSettings instance.
        /// </summary>
        public ExportSettings(String filePath)
        {
            _filePath = filePath;
        }
        public ExportSettings()
        {
        }
        //initialize with settings from file or with default settings.
        public static ExportSettings CreateInstance(bool IsFirst)
        {
            if (!IsFirst)
            {
                ExportSettings exportSettings = XmlSerializationManager<ExportSettings>.Deserialize(TaskBase.GetExportSettingsFile());
                return exportSettings;
            }
            else
            {
                return new ExportSettings();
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
            // Save always writes to the settings folder and replaces any path given earlier, so
            // the constructor argument has no effect on where the file goes.
            _filePath = TaskManagerBase.SettingsFolderPath;
            if (Directory.Exists(_filePath) == false)
            {
                Directory.CreateDirectory(_filePath);
            }
            // The old file is removed first so the serializer writes a new file. If the removal
            // fails, the error is only logged and serialization is still attempted.
            try
            {
                if (Models.IO.File.Exists(_filePath + "\\ExportSettings.xml"))
                {
                    Models.IO.File.Delete(_filePath + "\\ExportSettings.xml");
                }
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("ExportSettings" , "Save" , ex.Message);
            }
            // This returns true whenever Serialize does not throw. A failure while serializing
            // propagates to the caller instead of returning false.
            XmlSerializationManager<ExportSettings>.Serialize(this, _filePath + "\\ExportSettings.xml");
            return true;
        }

        #endregion Methods

        #region Private Members

        public static string _filePath = "";

        #endregion Private Members

        #region Properties

        #endregion Properties

        #region CLASS ExportSetting
        /// <summary>
        /// Summary description for ExportSetting.
        /// </summary>
        [XmlType("ExportSetting", Namespace = "http://schemas.pelvera.com/GenC2/exportsettings/")]
        public class ExportSetting
        {
            public ExportSetting()
            {
            }

            [XmlAttribute]
            public string EmailServer = "";

            [XmlAttribute]
            public string EmailAddress = "";
        }

        #endregion

    }
    #endregion CLASS ExportSettings
}
