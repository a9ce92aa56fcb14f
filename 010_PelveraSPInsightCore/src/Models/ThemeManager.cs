/*
 * Loads and saves the theme choice as XML. CreateInstance either deserializes a ThemeManager from
 * the value TaskBase.GetThemeInfo returns or builds a new one with a default ThemeSettingsClass.
 * Save writes the current instance to ThemeSettings.xml in the settings folder. The folder path
 * lives in a static field shared by every instance, so the path constructor and Save each change
 * it for all of them.
 */
#region Namespaces

using System;
using System.IO;
using System.Xml.Serialization;
using Pelvera.SPInsight.Core.Models;
using Pelvera.Windows.Application.Logging;

#endregion Namespaces

namespace Pelvera.SPInsight.Core.Models
{
    /// <summary>
    /// Class used to Manage Theme
    /// </summary>
    [Serializable]
    [XmlType("ThemeManager", Namespace = "http://schemas.pelvera.com/SPInsight/ThemeManager")]
    public class ThemeManager
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ThemeManager"/> class.
        /// </summary>
        /// <param name="filePath">The file path.</param>
        public ThemeManager(string filePath)
        {
            _filePath = filePath;
        }

        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to rebuild the object during
        /// Deserialize; this one leaves _filePath as it was.
        /// </summary>
        public ThemeManager()
        {
        }

        #endregion Constructors

        #region Methods

        public static ThemeManager CreateInstance(bool IsFirst)
        {
            if (!IsFirst)
            {
                ThemeManager configInfo = XmlSerializationManager<ThemeManager>.Deserialize(TaskBase.GetThemeInfo());

                return configInfo;
            }
            else
            {
                return new ThemeManager();
            }
        }

        /// <summary>
        /// To Save Settings from the UI.
        /// </summary>
        public bool Save()
        {
            // Save always writes to the settings folder and replaces any path given to the
            // constructor. A failure while deleting the old file is only logged, and Save still
            // serializes and returns true.
            _filePath = TaskManagerBase.SettingsFolderPath;

            if (!Directory.Exists(_filePath))
            {
                Directory.CreateDirectory(_filePath);
            }

            try
            {
                if (IO.File.Exists(_filePath + "\\ThemeSettings.xml"))
                {
                    IO.File.DeleteFile(_filePath + "\\ThemeSettings.xml");
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ThemeSettings", "Save", ex.Message);
            }

            XmlSerializationManager<ThemeManager>.Serialize(this, _filePath + "\\ThemeSettings.xml");

            return true;
        }

        #endregion Methods

        #region Fields

        /// <summary>
        /// Defines status of the FilePath
        /// </summary>
        public static string _filePath = "";

        #endregion Fields

        #region Xml Properties

        /// <summary>
        /// XmlSerializer skips static fields, so this element and its three attributes are the only
        /// data the saved XML holds.
        /// </summary>
        [XmlElement] public ThemeSettingsClass theme = new ThemeSettingsClass();

        #endregion Xml Properties
    }

    [XmlType("ThemeSettingsClass", Namespace = "http://schemas.pelvera.com/SPInsight/ThemeSettingsClass/")]
    public class ThemeSettingsClass
    {
        #region Attributes

        [XmlAttribute] public bool IsSelected;

        [XmlAttribute] public string ThemeColor = "";

        [XmlAttribute] public string ThemeName = "";

        #endregion Attributes
    }
}
