using System;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using System.IO;
using System.Xml.Schema;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint;
using Microsoft.Win32;

namespace BririVan.Models
{
    /// <summary>
    /// Xml Serialization Extension
    /// </summary>
    public class XmlSerializationManager<T>
    {
        /// <summary>
        /// Function to serialize
        /// </summary>
        public static void Serialize(T serializableObject, string absoluteFilePath)
        {
            FileStream fileStream = null;
            XmlSerializer serializer = null;
            try
            {
                // Truncate clears an existing file so a shorter document leaves no stale tail;
                // Create is used when the file is absent because Truncate needs an existing file.
                fileStream = new FileStream(absoluteFilePath, File.Exists(absoluteFilePath) ? FileMode.Truncate : FileMode.Create);
                serializer = new XmlSerializer((typeof(T)));
                serializer.Serialize(fileStream, serializableObject);
                fileStream.Flush();
                fileStream.Close();
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so callers cannot tell from the return whether
                // the file was written.
                ErrorLogHost.ErrorLogger.GetLogger().LogError("XmlSerializationManager", "Serialize", absoluteFilePath, ex.Message);
            }
            finally
            {
                if (fileStream != null)
                {
                    fileStream.Dispose();
                    fileStream = null;
                }
            }
        }

        ///<summary>
        ///Desrializes the saved config file 
        ///</summary>
        public static T Deserialize(String absoluteFilePath)
        {

            // If the config file does not exist, return the default value
            T configObject = default(T);
            // A missing file yields default(T), which is null for class types, so callers must
            // check for null.
            if (!File.Exists(absoluteFilePath))
            {
                return configObject;
            }
            FileStream fileStream = null;
            XmlSerializer serializer = null;
            try
            {
                fileStream = new FileStream(absoluteFilePath, FileMode.Open, FileAccess.Read);
                serializer = new XmlSerializer((typeof(T)));
                configObject = (T)serializer.Deserialize(fileStream);
                fileStream.Close();
                return configObject;
            }
            catch (Exception ex)
            {
                // Logs the inner message too, since XmlSerializer wraps the actual parse error in
                // an InvalidOperationException.
                ErrorLogHost.ErrorLogger.GetLogger().LogError("XmlSerializationManager", "Deserialize", absoluteFilePath, ex.Message, ex.InnerException != null ? ex.InnerException.Message : string.Empty);
                return configObject;
            }
            finally
            {
                if (fileStream != null)
                {
                    fileStream.Dispose();
                    fileStream = null;
                }
            }
        }
    }
}
