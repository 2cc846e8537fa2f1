/*
 * Reads one column's encryption metadata from a DataTable schema into a serializable value with
 * read-only properties. The constructor checks the table and field name and finds the column. It
 * then copies up to five ExtendedProperties entries (IsEncrypted, EncryptionKey, EncryptionFormat,
 * DecryptionDataType, DecryptionSize) into private fields. A key that is absent leaves its field
 * at the default, so a column with no metadata gives IsEncrypted false, a null key and format, and
 * zeros.
 */
namespace Ixtelix.Data.Encryption
{
    using System;
    using System.Data;

    [Serializable]
    public struct ColumnEncryptionSettings
    {
        private bool _isEncrypted;
        private string _encryptionKey;
        private string _encryptionFormat;
        private int _decryptionDataType;
        private int _decryptionSize;

        public ColumnEncryptionSettings(string fieldName, DataTable dataTable)
        {
            // Assigning a zeroed instance first gives every field a value before the instance
            // method below is called, which a struct constructor must do before using this.
            this = new ColumnEncryptionSettings();
            this.LoadEncryptionSettings(fieldName, dataTable);
        }

        public bool IsEncrypted
        {
            get
            {
                return _isEncrypted;
            }
        }

        public string EncryptionKey
        {
            get
            {
                return _encryptionKey;
            }
        }

        public string EncryptionFormat
        {
            get
            {
                return _encryptionFormat;
            }
        }

        public int DecryptionDataType
        {
            get
            {
                return _decryptionDataType;
            }
        }

        public int DecryptionSize
        {
            get
            {
                return _decryptionSize;
            }
        }

        private void LoadEncryptionSettings(string fieldName, DataTable dataTable)
        {
            DataColumn column = null;

            if (dataTable == null)
            {
                throw new ArgumentException("DataTable is nothing!", nameof(dataTable));
            }

            // Blank names such as "" or "   " are rejected as well as null.
            if (fieldName == null || string.IsNullOrWhiteSpace(fieldName))
            {
                throw new ArgumentException("Es wurde kein Feldname angegeben!", nameof(fieldName));
            }

            // The Columns indexer returns null when no column has that name, which the next check
            // turns into an exception.
            column = dataTable.Columns[fieldName];

            if (column == null)
            {
                throw new InvalidOperationException(string.Format("Die Spalte \"{0}\" konnte in der Tabelle \"{1}\" nicht gefunden werden!", fieldName, dataTable.TableName));
            }

            if (column.ExtendedProperties.ContainsKey("IsEncrypted"))
            {
                // Conversions.ToBoolean accepts values such as true or "True"; a stored value it
                // cannot convert throws here, and the settings are not created.
                _isEncrypted = Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(column.ExtendedProperties["IsEncrypted"]);
            }

            if (column.ExtendedProperties.ContainsKey("EncryptionKey"))
            {
                _encryptionKey = column.ExtendedProperties["EncryptionKey"].ToString();
            }

            if (column.ExtendedProperties.ContainsKey("EncryptionFormat"))
            {
                _encryptionFormat = column.ExtendedProperties["EncryptionFormat"].ToString();
            }

            if (column.ExtendedProperties.ContainsKey("DecryptionDataType"))
            {
                // The stored number is the type code that ConvertValue in DataRowObjectEncryption
                // switches on when reading the column back.
                _decryptionDataType = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(column.ExtendedProperties["DecryptionDataType"]);
            }

            if (column.ExtendedProperties.ContainsKey("DecryptionSize"))
            {
                _decryptionSize = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(column.ExtendedProperties["DecryptionSize"]);
            }
        }
    }
}
