/*
 * Resolves the folder paths the service uses. The configuration file sits in a fixed subfolder of
 * the machine-wide application data folder, and the user data folder is read from that file.
 * CommonUserDataPath and LogFolderPath therefore depend on ConfigurationFilePath. The program and
 * application data paths are computed once and cached, while the user data path is recomputed on
 * every read.
 */
using System;
using System.Windows.Forms;
using System.IO;
using Microsoft.SharePoint.Administration;

namespace BririVan.Models
{
    ///<summary>
    ///AgentBase Class
    ///</summary>
    public static class AgentBase
    {
        public static string LogFolderPath
        {
            get
            {
                return System.IO.Path.Combine(AgentBase.CommonUserDataPath, "Log");
            }
        }
        public static string ConfigurationFilePath
        {
            get
            {
                return System.IO.Path.Combine(AgentBase.CommonAppDataPath, "DockitSPMgrServiceConfiguration.xml");
            }
        }
        private static string strCommonUserDataPath = string.Empty;
        private static string Errormessage = string.Empty;
        /// <summary>
        /// Rereads the configuration file on each access, so a path written to the file after start
        /// is picked up by the next read; the backing field only holds the last result.
        /// </summary>
        public static string CommonUserDataPath
        {
            get
            {
                strCommonUserDataPath = RetrieveDataFromConfiguration();
                return strCommonUserDataPath;
            }
        }
        /// <summary>
        /// Returns the configured folder with the fixed service folder name as its last segment,
        /// compared case-insensitively. A configured D:\Data becomes D:\Data plus that name, and a
        /// path already ending in it is kept as is. A missing configuration file, or any exception
        /// such as a failed deserialization, yields the fixed public documents path instead, and
        /// the exception text is kept in Errormessage.
        /// </summary>
        public static string RetrieveDataFromConfiguration()
        {
            string strCommonUserDataPath = string.Empty;
            try
            {
                Errormessage = string.Empty;
                if (System.IO.File.Exists(AgentBase.ConfigurationFilePath))
                {
                    ConfigurationManager.Deserialize();
                    if (ConfigurationManager.ProductConfig.CommonUserDataPath.EndsWith("\\Dockit SharePoint Manager Service", StringComparison.InvariantCultureIgnoreCase))
                    {
                        strCommonUserDataPath = ConfigurationManager.ProductConfig.CommonUserDataPath;
                    }
                    else
                    {
                        strCommonUserDataPath = System.IO.Path.Combine(ConfigurationManager.ProductConfig.CommonUserDataPath, "Dockit SharePoint Manager Service");
                    }
                }
                else
                {
                    strCommonUserDataPath = string.Format(@"{0}\{1}", @"C:\Users\Public\Documents", "Dockit SharePoint Manager Service");
                }
            }
            catch (Exception ex)
            {
                Errormessage = ex.Message;
                strCommonUserDataPath = string.Format(@"{0}\{1}", @"C:\Users\Public\Documents", "Dockit SharePoint Manager Service");
            }

            return strCommonUserDataPath;
        }
        private static string strProgramFilesPath = string.Empty;
        public static string ProgramFilesPath
        {
            get
            {
                if (string.IsNullOrEmpty(strProgramFilesPath))
                {
                    strProgramFilesPath = System.Windows.Forms.Application.StartupPath;
                }

                return strProgramFilesPath;
            }
        }
        private static string strCommonAppDataPath = string.Empty;
        public static string CommonAppDataPath
        {
            get
            {
                if (string.IsNullOrEmpty(strCommonAppDataPath))
                {
                    strCommonAppDataPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"Pelvera\Dockit SharePoint Manager Service\1x");
                }

                return strCommonAppDataPath;
            }
        }
    }
}
