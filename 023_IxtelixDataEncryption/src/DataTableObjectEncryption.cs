/*
 * Collection base for encrypted row objects that adds two table-level encryption features to
 * DataTableObject. IsEncrypted reads the table's IsEncrypted extended property once and caches it.
 * CreateId replaces the base key generation when the Id column is marked as encrypted. In that
 * case it decodes every existing Id, takes the largest, adds one, then formats and encodes the
 * result before storing it in the new row.
 */
namespace Ixtelix.Data.Encryption
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Linq;
    using System.Xml.Serialization;

    [Serializable]
    public abstract class DataTableObjectEncryption<T> : DataTableObject<T> where T : DataRowObjectEncryption, new()
    {
        /// <summary>
        /// Set once the table-level property has been read; every constructor clears it, so
        /// IsEncrypted loads lazily on first use.
        /// </summary>
        private bool isExtendedPropertiesLoaded;
        private bool _isEncrypted;

        protected DataTableObjectEncryption() : base()
        {
            isExtendedPropertiesLoaded = false;
        }

        protected DataTableObjectEncryption(object[] dbArgs, string filterExpression, string sort, bool noLoadData, bool forceRequery) : base()
        {
            isExtendedPropertiesLoaded = false;
            Init(dbArgs, filterExpression, sort, noLoadData, forceRequery, "", false);
        }

        protected DataTableObjectEncryption(Func<IEnumerable<T>> getList, string sort, DataTableObject<T> sourceList) : base()
        {
            isExtendedPropertiesLoaded = false;
            InitList(getList, sort, sourceList);
        }

        protected DataTableObjectEncryption(IEnumerable<T> filteredList, string sort, DataTableObject<T> sourceList) : base()
        {
            isExtendedPropertiesLoaded = false;
            InitList(filteredList, sort, sourceList);
        }

        [Obsolete()]
        protected DataTableObjectEncryption(IEnumerable<T> list, string sort)
        {
            isExtendedPropertiesLoaded = false;
            InitList(list, sort);
        }

        public bool IsEncrypted
        {
            get
            {
                LoadEnryptionSetting();
                return this._isEncrypted;
            }
        }

        private void LoadEnryptionSetting()
        {
            if (!isExtendedPropertiesLoaded)
            {
                // With no table yet, this reports false without setting the loaded flag, so a
                // later call reads the property once a table exists.
                if (DataTable == null)
                {
                    _isEncrypted = false;
                    return;
                }

                if (DataTable.ExtendedProperties.ContainsKey("IsEncrypted"))
                {
                    _isEncrypted = Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(DataTable.ExtendedProperties["IsEncrypted"]);
                }

                // From here on the cached value is returned, even if the extended property changes
                // afterwards.
                isExtendedPropertiesLoaded = true;
            }
        }

        protected override void CreateId(DataRow dataRow)
        {
            // Rows that are null or deleted, or whose table has no Id column, get no Id at all
            // here, not even from the base implementation.
            if (DataTable != null && dataRow != null && dataRow.RowState != DataRowState.Deleted && DataTable.Columns["Id"] != null)
            {
                // Settings are built fresh on each call from the current table schema rather than
                // cached.
                ColumnEncryptionSettings idColumnSettings = new ColumnEncryptionSettings("Id", this.DataTable);
                if (idColumnSettings.IsEncrypted)
                {
                    // Try to get the new Id for the new row:
                    List<DataRow> rows = new List<DataRow>();
                    rows.AddRange(this.DataTable.Select());

                    // Every row's Id is decrypted with the keyless Decode and parsed as an
                    // integer; an empty table starts counting from zero.
                    int maxId = rows.Count == 0 ? 0 : rows.Max((r) => Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(System.Text.Crypting.Decode(Microsoft.VisualBasic.CompilerServices.Conversions.ToString(r["id"]))));

                    // Neuen Primary Key festlegen:
                    maxId = checked(maxId + 1);

                    // Example: existing Ids decode to 3 and 7, so maxId becomes 8; with
                    // EncryptionFormat "D4" the text "0008" is encoded, and a null format gives
                    // "8". Going past int.MaxValue throws from the checked addition.
                    if (string.IsNullOrWhiteSpace(idColumnSettings.EncryptionKey))
                    {
                        dataRow["Id"] = System.Text.Crypting.Encode(maxId.ToString(idColumnSettings.EncryptionFormat, CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        dataRow["Id"] = System.Text.Crypting.Encode(maxId.ToString(idColumnSettings.EncryptionFormat, CultureInfo.InvariantCulture), idColumnSettings.EncryptionKey);
                    }
                }
                else
                {
                    // An Id column that is not encrypted falls back to the base key generation.
                    base.CreateId(dataRow);
                }
            }
        }
    }

}
