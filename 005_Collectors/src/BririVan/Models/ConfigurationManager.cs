/*
 * Keeps one process-wide Configuration instance and moves it to and from an XML file under
 * AgentBase.CommonAppDataPath using XmlSerializer. Deserialize replaces ProductConfig from that
 * file, and Serialize writes the current ProductConfig back to it. Both methods log failures
 * through Log.WriteLine and never rethrow, so a caller cannot tell from the call whether the file
 * was read or written.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Pelvera.DockitSPMgrService.Logging;

namespace BririVan.Models
{
    public static class ConfigurationManager
    {
        /// <summary>
        /// Shared by every caller; it starts as a default Configuration, so reads before
        /// Deserialize see defaults instead of null.
        /// </summary>
        public static Configuration ProductConfig = new Configuration();

        public static void Serialize()
        {
            string xmlFilePath = string.Empty;
            try
            {
                if (ProductConfig != null)
                {
                    xmlFilePath = Path.Combine(AgentBase.CommonAppDataPath, "DockitSPMgrServiceConfiguration.xml");

                    // Truncate is valid only on an existing file and CreateNew only on a missing
                    // one, so the mode follows the File.Exists check; either way the old contents
                    // are discarded before writing.
                    using (FileStream xmlStream = new FileStream(xmlFilePath, (File.Exists(xmlFilePath)) ? FileMode.Truncate : FileMode.CreateNew))
                    {
                        XmlSerializer ser = new XmlSerializer(typeof(BririVan.Models.Configuration));
                        ser.Serialize(xmlStream, ProductConfig);
                        xmlStream.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteLine("ConfigurationManager", "Serialize", new string[] { "Serializing configuration", xmlFilePath, ex.Message });
            }
        }

        public static void Deserialize()
        {
            string xmlFilePath = string.Empty;

            try
            {
                // Reset first, so a missing, unreadable or malformed file leaves default settings
                // rather than whatever was loaded before.
                ProductConfig = new Configuration();
                xmlFilePath = Path.Combine(AgentBase.CommonAppDataPath, "DockitSPMgrServiceConfiguration.xml");

                if (File.Exists(xmlFilePath))
                {
                    using (FileStream xmlStream = new FileStream(xmlFilePath, FileMode.Open, FileAccess.Read))
                    {
                        // The inner catch handles XML that fails to deserialize; the outer one
                        // handles errors building the path or opening the file.
                        try
                        {
                            XmlSerializer ser = new XmlSerializer(typeof(BririVan.Models.Configuration));
                            ProductConfig = (Configuration)ser.Deserialize(xmlStream);
                            xmlStream.Close();
                        }
                        catch (Exception ex)
                        {
                            Log.WriteLine("ConfigurationManager", "Deserialize", new string[] { xmlFilePath, ex.Message });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteLine("ConfigurationManager", "Deserialize", new string[] { xmlFilePath, ex.Message });
            }
        }
    }
}
