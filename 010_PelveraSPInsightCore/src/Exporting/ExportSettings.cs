namespace Pelvera.SPInsight.Core.Exporting
{
    using System;
    using System.Runtime.Serialization;
    using Pelvera.SPInsight.Core;

    /// <summary>
    /// Serialized by DataContractSerializer. The private fields are the data members, so each
    /// field's name becomes its element name in the serialized form. Renaming a field therefore
    /// breaks reading settings that were saved earlier.
    /// </summary>
    [DataContract(Name = "ExportSettings")]
    public abstract class ExportSettings
    {
        #region Member Variables

        /// <summary>
        /// Marked on the field rather than the property, so the property names can change without
        /// affecting the serialized form.
        /// </summary>
        [DataMember]
        private string columnExtendedValue;
        /// <summary>
        /// Stores a full DateTime value, not a format string. If it is never set it holds
        /// DateTime.MinValue.
        /// </summary>
        [DataMember]
        private DateTime datetimeFormat;
        [DataMember]
        private string headerColorValue;
        [DataMember]
        private string rowColor;

        #endregion Member Variables

        #region Constructor

        /// <summary>
        /// Constructs <c>ExportSettings</c> object which is base class for the export specific settings
        /// </summary>
        protected ExportSettings()
        {

        }

        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// Gets and sets the columnExtended
        /// </summary>
        public string columnExtended
        {
            // Reads and writes the field directly with no validation, so null is kept as null.
            get
            {
                return this.columnExtendedValue;
            }
            set
            {
                columnExtendedValue = value;
            }
        }

        /// <summary>
        /// Gets and sets the header Color
        /// </summary>
        public string headerColor
        {
            get
            {
                return this.headerColorValue;
            }
            set
            {
                headerColorValue = value;
            }
        }

        /// <summary>
        /// Gets and sets the row Color
        /// </summary>
        public string RowColor
        {
            get
            {
                return this.rowColor;
            }
            set
            {
                rowColor = value;
            }
        }

        /// <summary>
        /// Gets and sets the DateTimeFormat
        /// </summary>
        public DateTime DatetimeFormat
        {
            // Returns whatever value was last set. If it was never set, this is the default
            // DateTime.
            get
            {
                return this.datetimeFormat;
            }
            set
            {
                datetimeFormat = value;
            }
        }

        #endregion Public Properties
    }
}
