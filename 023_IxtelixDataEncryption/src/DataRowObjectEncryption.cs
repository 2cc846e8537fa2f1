/*
 * Adds per-column encryption to a row object built on DataRowObject. GetRowValue and SetRowValue
 * first look up the column's ColumnEncryptionSettings, built from the TableSchema a subclass
 * supplies and cached per field name. Columns that are not encrypted go straight to the base
 * implementation. For an encrypted column, a value is written as its invariant-culture text passed
 * through Crypting.Encode. It is read back by decoding the stored string and converting it with
 * ConvertValue to the column's DecryptionDataType before the cast to T.
 */
namespace Ixtelix.Data.Encryption
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Linq;

    [Serializable]
    public abstract class DataRowObjectEncryption : DataRowObject
    {
        /// <summary>
        /// Settings per field name, filled lazily by the indexer; the default string comparer
        /// treats "Name" and "name" as separate entries.
        /// </summary>
        private readonly Dictionary<string, ColumnEncryptionSettings> _encryptionSettings;

        protected DataRowObjectEncryption()
            : base()
        {
            this._encryptionSettings = new Dictionary<string, ColumnEncryptionSettings>();
        }

        protected DataRowObjectEncryption(DataRow dataRow)
            : base(dataRow)
        {
            this._encryptionSettings = new Dictionary<string, ColumnEncryptionSettings>();
        }

        /// <summary>
        /// Schema whose column ExtendedProperties describe encryption; each field's entry is read
        /// once, so later changes to those properties are not seen by this instance.
        /// </summary>
        protected abstract DataTable TableSchema { get; }

        [System.Runtime.CompilerServices.IndexerName("EncryptionSettings")]
        private ColumnEncryptionSettings this[string fieldName]
        {
            get
            {
                // The first access for a field builds its settings from TableSchema, which throws
                // if the schema is null or lacks the column; nothing is cached then, so the next
                // access tries again.
                if (!_encryptionSettings.ContainsKey(fieldName))
                {
                    _encryptionSettings.Add(fieldName, new ColumnEncryptionSettings(fieldName, this.TableSchema));
                }

                return _encryptionSettings[fieldName];
            }
        }

        protected override T GetRowValue<T>(string fieldName, T defaultValue)
        {
            T result = default;
            ColumnEncryptionSettings settings = this[fieldName];

            if (!settings.IsEncrypted)
            {
                result = base.GetRowValue(fieldName, defaultValue);
            }
            else
            {
                // Encrypted columns hold strings, so the raw value is fetched as a string with a
                // null default whatever T is.
                string cryptedValue = base.GetRowValue<string>(fieldName, null);

                // A null, empty or blank stored value yields default(T), for example 0 for int,
                // rather than the defaultValue argument.
                if (string.IsNullOrWhiteSpace(cryptedValue))
                {
                    result = default;
                }
                else
                {
                    // Example: a column with DecryptionDataType Double whose decoded text is "1.5"
                    // gives the double 1.5, which ToGenericParameter then converts to T.
                    result = Microsoft.VisualBasic.CompilerServices.Conversions.ToGenericParameter<T>(ConvertValue(System.Text.Crypting.Decode(cryptedValue), settings.DecryptionDataType));
                }
            }

            return result;
        }

        protected override void SetRowValue<T>(string fieldName, T value, string relPropertyName = null)
        {
            ColumnEncryptionSettings settings = this[fieldName];

            if (!settings.IsEncrypted)
            {
                base.SetRowValue(fieldName, value, relPropertyName);
            }
            else
            {
                // Invariant culture keeps numbers stable when written, e.g. 1.5 becomes "1.5", and
                // ConvertValue reads doubles, date-times and dates back with the same culture.
                string plainText = System.Convert.ToString(value, CultureInfo.InvariantCulture);

                // A key made only of spaces counts as no key, so the single-argument Encode is
                // used.
                if (string.IsNullOrWhiteSpace(settings.EncryptionKey))
                {
                    base.SetRowValue<string>(fieldName, System.Text.Crypting.Encode(plainText), relPropertyName);
                }
                else
                {
                    base.SetRowValue<string>(fieldName, System.Text.Crypting.Encode(plainText, settings.EncryptionKey), relPropertyName);
                }
            }
        }

        /// <summary>
        /// Converts the string value to the data type given by the numeric constant.
        /// </summary>
        private object ConvertValue(string value, int typeNr)
        {
            object result;

            // Text that does not parse, an Image column or an unlisted code throws
            // InvalidOperationException, so reading such a column fails instead of returning a
            // value.
            switch (typeNr)
            {
                case (int)DBType.String:
                    {
                        result = value;
                        break;
                    }
                case (int)DBType.Integer:
                    {
                        int newValue;
                        
                        // NumberStyles.Any allows signs, group separators, currency symbols and
                        // surrounding spaces in the current culture; for example " 42 " parses to
                        // 42.
                        if (!(int.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, out newValue)))
                        {
                            throw new InvalidOperationException(string.Format("Der Wert \"{0}\" konnte nicht in den Typ \"{1}\" umgewandelt werden.", value, "Integer"));
                        }

                        result = newValue;
                        break;
                    }
                case (int)DBType.Double:
                    {
                        double newValue;

                        if (!(double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out newValue)))
                        {
                            throw new InvalidOperationException(string.Format("Der Wert \"{0}\" konnte nicht in den Typ \"{1}\" umgewandelt werden.", value, nameof(Double)));
                        }

                        result = newValue;
                        break;
                    }
                case (int)DBType.DateTime:
                    {
                        DateTime newValue;

                        if (!(DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out newValue)))
                        {
                            throw new InvalidOperationException(string.Format("Der Wert \"{0}\" konnte nicht in den Typ \"{1}\" umgewandelt werden.", value, nameof(DateTime)));
                        }

                        result = newValue;
                        break;
                    }
                case (int)DBType.Date:
                    {
                        DateTime newValue;

                        if (!(DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, out newValue)))
                        {
                            throw new InvalidOperationException(string.Format("Der Wert \"{0}\" konnte nicht in den Typ \"{1}\" umgewandelt werden.", value, "Date"));
                        }

                        // Only the day part is kept, so any time of day in the stored text becomes
                        // midnight.
                        result = newValue.Date;
                        break;
                    }
                case (int)DBType.Image:
                    {
                        throw new InvalidOperationException("Der Typ \"Image / Blob\" wird nicht unterstützt!");
                    }
                default:
                    {
                        throw new InvalidOperationException("Unbekannter Datentyp!");
                    }
            }

            return result;
        }

        /// <summary>
        /// Maps the same type codes to CLR types: Date and DateTime both map to DateTime, Image
        /// maps to byte[], and unknown codes throw.
        /// </summary>
        private static Type ConvertDataType(int typeNr)
        {
            Type result;

            switch (typeNr)
            {
                case (int)DBType.String:
                    {
                        result = typeof(string);
                        break;
                    }
                case (int)DBType.Integer:
                    {
                        result = typeof(int);
                        break;
                    }
                case (int)DBType.Double:
                    {
                        result = typeof(Double);
                        break;
                    }
                case (int)DBType.DateTime:
                    {
                        result = typeof(DateTime);
                        break;
                    }
                case (int)DBType.Date:
                    {
                        result = typeof(DateTime);
                        break;
                    }
                case (int)DBType.Image:
                    {
                        result = typeof(byte[]);
                        break;
                    }
                default:
                    {
                        throw new InvalidOperationException("Unbekannter Datentyp!");
                    }
            }

            return result;
        }
    }

}
