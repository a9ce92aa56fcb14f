/*
 * Generic static helpers that write an object of type T to an XML file with XmlSerializer and read
 * it back. Failures in either method are logged and not rethrown, so callers only see the absence
 * of a result.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Manages xml serialization for any generic object.
    /// </summary>
    public class XmlSerializationManager<T>
    {
        /// <summary>
        /// The argument is not stored, and both methods are static, so no instance is needed to use
        /// them.
        /// </summary>
        public XmlSerializationManager(string value)
        { 
        }

        /// <summary>
        /// Serialize the object inside the file.
        /// </summary>
        public static void Serialize(T serializableObject, string absoluteFilePath)
        {
            FileStream lObjFileStream = null;
            XmlSerializer lObjSerializer = null;
            try
            {
                //Create the file stream with mode, for overriding 
                //the file use FileMode.Truncate, else FileMode.CreateNew
                lObjFileStream = new FileStream(absoluteFilePath,(File.Exists(absoluteFilePath)) ? FileMode.Truncate : FileMode.CreateNew);
                lObjSerializer = new XmlSerializer(typeof(T));
                lObjSerializer.Serialize(lObjFileStream, serializableObject);
                //flush the file for immediate release and call close 
                lObjFileStream.Flush();
                lObjFileStream.Close();
            }
            catch (Exception ex)
            {
                // The exception is logged and not rethrown, so a caller cannot tell that the write
                // failed.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("XmlSerializationManager", "Serialize", absoluteFilePath, ex.Message);
            }
            finally
            {
                if (lObjFileStream != null)
                {
                    lObjFileStream.Dispose();
                    lObjFileStream = null;
                }
                lObjSerializer = null;
            }
        }

        /// <summary>
        /// Deserialize the object inside the file.
        /// </summary>
        public static T Deserialize(string absoluteFilePath)
        {
            // default(T) (null for reference types) is returned when the file is missing or cannot
            // be deserialized.
            T lObjDeserilaizedObject = default(T);
            if (File.Exists(absoluteFilePath))
            {
                FileStream lObjFileStream = null;
                XmlSerializer lObjSerializer = null;
                try
                {
                    lObjFileStream = new FileStream(absoluteFilePath, FileMode.Open, FileAccess.Read);
                    lObjSerializer = new XmlSerializer(typeof(T));
                    //Get the serialized data and cast it as return type
                    using (XmlReader lObjReader = XmlReader.Create(lObjFileStream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null }))
                    {
                        lObjDeserilaizedObject = (T)lObjSerializer.Deserialize(lObjReader);
                    }
                    lObjFileStream.Close();
                }
                catch (Exception ex)
                {

                    // XmlSerializer wraps XML parse errors in an exception whose inner exception
                    // has the details, so the inner message is logged too when present.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("XmlSerializationManager",
                        "Deserialize",
                        absoluteFilePath, ex.Message, ex.InnerException != null ? ex.InnerException.Message : string.Empty);
                }
                finally
                {
                    if (lObjFileStream != null)
                    {
                        lObjFileStream.Dispose();
                        lObjFileStream = null;
                    }
                    lObjSerializer = null;
                }
            }
            return lObjDeserilaizedObject;
        }
    }
}
