using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;

namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// The SQL login the console is configured with (ConfigurationSettings), used when no SQL
    /// admin of the machine is known.
    /// </summary>
    public static class ExecuteSql
    {
        /// <summary>The configured SQL user name; empty for Windows authentication.</summary>
        public static string NVAdmin
        {
            get
            {
                ConfigurationSettings settings = ConfigurationSettings.CreateInstance(false);
                return settings != null ? settings.SourceSQL.Username : "";
            }
        }

        /// <summary>The stored password of the configured SQL user.</summary>
        public static string NVAdminpwd
        {
            get
            {
                string user = NVAdmin;
                return string.IsNullOrEmpty(user) ? "" : ProfileManagerBase.GetSqlPassword(user);
            }
        }
    }
}
