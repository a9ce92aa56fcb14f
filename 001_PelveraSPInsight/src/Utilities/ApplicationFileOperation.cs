using System.Configuration;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Changes to the application's own configuration file.
    /// </summary>
    public static partial class ApplicationFileOperation
    {
        /// <summary>
        /// Sets an appSettings value in the running program's configuration file, adding the key
        /// when it is missing, and reloads the section so the new value is read at once.
        /// </summary>
        public static void UpdateAppConfigValue(string key, string value)
        {
            Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            if (config.AppSettings.Settings[key] == null)
            {
                config.AppSettings.Settings.Add(key, value);
            }
            else
            {
                config.AppSettings.Settings[key].Value = value;
            }
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
        }
    }
}
