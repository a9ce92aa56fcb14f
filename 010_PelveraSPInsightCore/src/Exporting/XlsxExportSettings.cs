/*
 * Holds the settings for one spreadsheet export (connection string, output file name, job, scope,
 * export type and identifiers) and saves them to or loads them from XML, using the data contract
 * name "ExportSettings". Each constructor fills only its own subset of fields and leaves the rest
 * at their defaults, so code reading an instance has to know which overload built it. WriteObject
 * and ReadObject each build a DataContractSerializer for this type. WriteObject writes a passed
 * instance to a file, and ReadObject returns a new instance from a file, so neither reads nor
 * changes the instance it is called on.
 */
using System.Xml;
using System.Runtime.Serialization;
using System.IO;
using System.Runtime.CompilerServices;


namespace Pelvera.SPInsight.Core.Exporting
{
    /// <summary>
    /// The contract name "ExportSettings", not the class name, becomes the XML root element name,
    /// and ReadObject checks that name when loading.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute(Name = "ExportSettings")]
    public sealed class XlsxExportSettings : ExportSettings, System.Runtime.Serialization.IExtensibleDataObject
    {
        [DataMember]
        public string uniqueIdentifier;
        [DataMember]
        public string spreadsheetType;
        [DataMember]
        public string connectionString;
        [DataMember]
        public string excelFileName;
        [DataMember]
        public int jobId;
        [DataMember]
        public int scope;
        [DataMember]
        public ExportType exportType;
        [DataMember]
        public bool nodeHasChildren;
        /// <summary>
        /// Nullable, so a missing identifier stays null through serialization instead of turning
        /// into zero.
        /// </summary>
        [DataMember]
        public int? uniqueId;

        /// <summary>
        /// jobId and scope stay 0, uniqueId stays null and exportType keeps its default value.
        /// </summary>
        public XlsxExportSettings(string documentType, string conn, string fileName)
            : base()
        {
            this.spreadsheetType = documentType;
            this.connectionString = conn;
            this.excelFileName = fileName;
        }
        public XlsxExportSettings(string conn, string fileName, int _jobId, int _scope, ExportType _exportType, bool _nodeHasChildren, int? _uniqueId)
            : base()
        {
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.jobId = _jobId;
            this.scope = _scope;
            this.exportType = _exportType;
            this.nodeHasChildren = _nodeHasChildren;
            this.uniqueId = _uniqueId;
        }
        /// <summary>
        /// spreadsheetType and uniqueIdentifier stay null with this overload.
        /// </summary>
        public XlsxExportSettings(string conn, string fileName, int _jobId, int _scope)
            : base()
        {
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.jobId = _jobId;
            this.scope = _scope;
        }
        public XlsxExportSettings(string documentType, string conn, string fileName,string uniqueidentifier)
            : base()
        {
            this.spreadsheetType = documentType;
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.uniqueIdentifier = uniqueidentifier;
        }

        public XlsxExportSettings(string documentType, string conn, string fileName, int Id, string uniqueidentifier)
            : base()
        {
            this.spreadsheetType = documentType;
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.jobId = Id;
            this.uniqueIdentifier = uniqueidentifier;
        }

        /// <summary>
        /// columnExtended is an inherited member, set here alongside this class's own fields.
        /// </summary>
        public XlsxExportSettings(string documentType, string conn, string fileName,int Id, string columnsExtended, string uniqueidentifier)
            : base()
        {
            this.spreadsheetType = documentType;
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.jobId = Id;
            this.columnExtended = columnsExtended;
            this.uniqueIdentifier = uniqueidentifier;
        }

         /// <summary>
         /// There is no explicit base call, but C# still runs the parameterless base constructor
         /// first, as in the overloads that write : base(). headerColor and RowColor are inherited
         /// members.
         /// </summary>
         public XlsxExportSettings(string documentType, string conn, string fileName, string uniqueidentifier,string headerStyle,string RowStyle)
        
        {
            this.spreadsheetType = documentType;
            this.connectionString = conn;
            this.excelFileName = fileName;
            this.uniqueIdentifier = uniqueidentifier;
            this.headerColor = headerStyle;
            this.RowColor = RowStyle;
        }

        #region IExtensibleDataObject Members
        /// <summary>
        /// Keeps XML elements the contract does not recognise when reading, so a later write can
        /// emit them again instead of dropping them.
        /// </summary>
        private System.Runtime.Serialization.ExtensionDataObject extensionDataValue;
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData
        {
            get
            {
                return this.extensionDataValue;
            }
            set
            {
                this.extensionDataValue = value;
            }
        }
        #endregion
        #region User Functions
        /// <summary>
        /// Serializes the argument rather than this instance. FileMode.Create overwrites an
        /// existing file at xmlFileName or creates a new one.
        /// </summary>
        public void WriteObject(string xmlFileName, XlsxExportSettings _exportsettings)
        {
            System.IO.FileStream writer = new System.IO.FileStream(xmlFileName, System.IO.FileMode.Create);
            System.Runtime.Serialization.DataContractSerializer setObject = new System.Runtime.Serialization.DataContractSerializer(typeof(XlsxExportSettings));
            setObject.WriteObject(writer, _exportsettings);
            writer.Close();
        }
        public XlsxExportSettings ReadObject(string fileName)
        {
            // FileMode.Open requires the file to already exist; otherwise the FileStream
            // constructor throws.
            System.IO.FileStream reader = new System.IO.FileStream(fileName, System.IO.FileMode.Open);
            // A newly constructed quotas object applies the default reading limits to the incoming
            // XML.
            XmlDictionaryReader xdr = XmlDictionaryReader.CreateTextReader(reader, new XmlDictionaryReaderQuotas());
            System.Runtime.Serialization.DataContractSerializer getObject = new System.Runtime.Serialization.DataContractSerializer(typeof(XlsxExportSettings));
            // Passing true makes the serializer check that the root element matches the contract
            // name and namespace, and throw if it does not.
            XlsxExportSettings exportsettings = (XlsxExportSettings)getObject.ReadObject(xdr, true);
            xdr.Close();
            reader.Close();
            return exportsettings;
        }
        #endregion

    }
}
