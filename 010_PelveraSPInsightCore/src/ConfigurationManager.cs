namespace Pelvera.SPInsight.Core
{
	#region Namespaces

	using System;
	using System.IO;
	using System.Xml.Serialization;
	using Pelvera.Windows.Application.Logging;

	#endregion

	/// <summary>
	/// This class creates and initializes the configuration.
	/// </summary>
	[XmlRoot, Serializable]
	public class Configuration
	{
		#region Public variables

		/// <summary>
		/// The element name is fixed so that files written earlier still bind to this field.
		/// </summary>
		[XmlElement("CommonUserDataPath")]
		public string CommonUserDataPath;

		#endregion Public variables
	}

	/// <summary>
	/// This class handles the configuration serialization & deserialization.
	/// </summary>
	public static class ConfigurationManager
	{
		#region Public variables

		/// <summary>
		/// This static class is responsible for maintaining the global configuration of SharePoint? Insight.
		/// First instance of the product, the object is created. Then the object is handled globally.
		/// </summary>
		public static Configuration ProductConfig = new Configuration();

		#endregion Public variables

		#region Public methods
			
		/// <summary>
		/// This method serializes the product configuration and stores it in file.
		/// </summary>
		public static void Serialize()
		{
			string filePath = string.Empty;

			try
			{
				// A null configuration is silently not written, and the existing file is left as
				// it was.
				if (ProductConfig != null)
				{
					filePath = Path.Combine(TaskManagerBase.CommonAppDataPath, "SPInsightConfiguration.xml");
					// Truncate is used when the file exists so that a shorter document does not
					// leave the old file's tail behind.
					using (FileStream fileStream = new FileStream(filePath, File.Exists(filePath) ? System.IO.FileMode.Truncate : System.IO.FileMode.Create))
					{
						XmlSerializer productXmlSerializer = new XmlSerializer(typeof(Configuration));
						productXmlSerializer.Serialize(fileStream, ProductConfig);
						fileStream.Close();
					}
				}
			}
			catch (Exception ex)
			{
				// Failures are only logged, so callers cannot tell whether the settings reached
				// disk.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Serialize", new object[] { "Serializing configuration", filePath, ex.Message });
			}
		}

		/// <summary>
		/// This method deserializes the product configuration  and populates it in runtime.
		/// </summary>
		public static void Deserialize()
		{
			string filePath = string.Empty;

			try
			{
				// Reset first so a missing or unreadable file leaves default settings rather than
				// stale ones.
				ProductConfig = new Configuration();
				filePath = Path.Combine(TaskManagerBase.CommonAppDataPath, "SPInsightConfiguration.xml");
				if (System.IO.File.Exists(filePath))
				{
					using (System.IO.FileStream fileStream = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
					{
						XmlSerializer productXmlSerializer = null;
						try
						{
							productXmlSerializer = new XmlSerializer(typeof(Configuration));
							// If the XML is malformed, the exception is caught below and the
							// defaults set above stay in place.
							ProductConfig = (Configuration)productXmlSerializer.Deserialize(fileStream);
							fileStream.Close();
						}
						catch (Exception ex)
						{
							ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Deserialize", new object[] { filePath, ex.Message });
						}
					}
				}
			}
			catch (Exception ex)
			{
				// The outer handler covers failures in building the path or opening the file; the
				// inner one covers parse errors.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ConfigurationManager", "Deserialize", new object[] { filePath, ex.Message });
			}
		}

		#endregion Public methods
	}
}
