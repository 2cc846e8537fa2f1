/*
 * A single shared data set connects the BaseDataSet machinery to this module. It loads SQL text
 * and table schemas from the embedded resources SqlStrings and TableSchemas. Before rows are
 * stored it stamps them with AppId, user and edit time. AppId is put in front of the arguments of
 * every SQL statement except plain inserts. Load, store and execute calls go to the SQL Server,
 * ODBC or OLE DB adapter by the exact runtime type of the connection. Unless DoNotStoreInRegistry
 * is set, the main and report-data provider and connection string are mirrored into the registry
 * through RegistryFunctions.
 */
using System;
using System.Data;
using System.Linq;
using System.Diagnostics;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Data.Odbc;
using System.Data.OleDb;
using Microsoft.VisualBasic.CompilerServices;
using System.Reflection;
using System.Resources;
using Ixtelix.Data.Core;
using Ixtelix.Data;
using Ixtelix.DataAdapter;

namespace Ixtelix.ReportServer.Dal
{
    /// <summary>
    /// Datenbasis für die Speicherung der Entitäten im Modul <see cref="N:Ixtelix.ReportServer.Dal">IXTELIX Report Server</see>.
    /// </summary>
    [DisplayName("ReportServerDataSet")]
    [Description("Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.")]
    public sealed class ReportServerDataSet : BaseDataSet
    {

        #region Singleton

        /// <summary>
        /// Created lazily on the first GetInstance call and then shared by every Table in this
        /// module.
        /// </summary>
        private static ReportServerDataSet _instance = null;
        private static readonly object _lock = new object();

        private ResourceManager _resMngrSql;
        private ResourceManager _resMngrTbl;
        private string _currentUser;
        /// <summary>
        /// Starts at 0 until a caller sets it; this value goes into every non-insert statement and
        /// every auto-filled AppId column.
        /// </summary>
        private int _appId;
        private ProviderName _RepDataProviderName;
        private string _RepDataConnectionString;

        /// <summary>
        /// Private, so GetInstance is the only way to get an instance; CurrentUser starts as the
        /// Windows logon name of the process.
        /// </summary>
        private ReportServerDataSet()
        {
            // Den Windows Anmeldenamen in die Eigenschaft einlesen.
            _currentUser = Environment.UserName;
        }

        /// <summary>
        /// The lock makes sure only one instance is ever built when threads race on the first call;
        /// every caller receives the same object.
        /// </summary>
        public static ReportServerDataSet GetInstance
        {
            get
            {
                // Verhindert, dass diese Einschränkung umgangen wird.
                lock (_lock)
                {
                    if (_instance == null)
                    {
                        _instance = new ReportServerDataSet();
                    }
                }
                return _instance;
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Created on first use; the resource base name is namespace + ".SqlStrings", i.e.
        /// "Ixtelix.ReportServer.Dal.SqlStrings", in this assembly.
        /// </summary>
        protected override ResourceManager RMSqlStrings
        {
            get
            {
                if (_resMngrSql == null)
                {
                    _resMngrSql = new ResourceManager(typeof(ReportServerDataSet).Namespace + ".SqlStrings", typeof(ReportServerDataSet).Assembly);
                }
                return _resMngrSql;
            }
        }
        /// <summary>
        /// The same TableSchemas resource that SchemaMngr reads.
        /// </summary>
        protected override ResourceManager RMTableSchemas
        {
            get
            {
                if (_resMngrTbl == null)
                {
                    _resMngrTbl = new ResourceManager(typeof(ReportServerDataSet).Namespace + ".TableSchemas", typeof(ReportServerDataSet).Assembly);
                }
                return _resMngrTbl;
            }
        }

        public string CurrentUser
        {
            [DebuggerNonUserCode()]
            get
            {
                return _currentUser;
            }
            [DebuggerNonUserCode()]
            set
            {
                // A null assignment is ignored, and change events fire only when the name actually
                // differs.
                if ((value != null))
                {
                    if (object.Equals(_currentUser, value) == false)
                    {
                        OnPropertyChanging("CurrentUser");
                        _currentUser = value;
                        OnPropertyChanged("CurrentUser");
                    }
                }
            }
        }

        public int AppId
        {
            [DebuggerNonUserCode()]
            get
            {
                return _appId;
            }
            [DebuggerNonUserCode()]
            set
            {
                // Events fire only on a real change; the new value applies to statements built
                // after it is set.
                if ((value != _appId))
                {
                    OnPropertyChanging("AppId");
                    _appId = value;
                    OnPropertyChanged("AppId");
                }
            }
        }
        #endregion

        #region ManageData

        /// <summary>
        /// Runs before rows are handed to the base: each row is wrapped in BeginEdit/EndEdit so the
        /// up to three stamped columns change as one edit. Null or empty input skips the stamping
        /// but still reaches the base.
        /// </summary>
        protected override void PrepareRowItems(DataTable table, DataRow[] dataRows)
        {
            if ((table != null))
            {
                if ((dataRows != null))
                {
                    if (dataRows.Length > 0)
                    {
                        int i = 0;
                        int loopTo = dataRows.Length - 1;
                        for (i = 0; i <= loopTo; i++)
                        {
                            dataRows[i].BeginEdit();

                            // AppId is written only when the table has such a column, the column
                            // is not Unique, and its schema does not set IgnoreAutoFill; otherwise
                            // the row keeps its own AppId.
                            if ((table.Columns["AppId"] != null))
                            {
                                if ((!table.Columns["AppId"].Unique))
                                {
                                    if ((!table.Columns["AppId"].IgnoreAutoFill()))
                                    {
                                        dataRows[i]["AppId"] = AppId;
                                    }
                                }
                            }

                            if ((table.Columns["UserEdited"] != null))
                            {
                                // Every row passed in is stamped, whatever its RowState, with
                                // CurrentUser and the local time.
                                dataRows[i]["UserEdited"] = CurrentUser;
                            }

                            if ((table.Columns["DateEdited"] != null))
                            {
                                dataRows[i]["DateEdited"] = System.DateTime.Now;
                            }

                            dataRows[i].EndEdit();
                        }
                    }
                }
            }
            base.PrepareRowItems(table, dataRows);
        }

        /// <summary>
        /// Insert statements get the caller's arguments unchanged. All others get AppId in front,
        /// shifting the caller's arguments by one: with AppId 7 and args {"R1"}, the base receives
        /// {7, "R1"}; with null args it receives {7}.
        /// </summary>
        protected override string GetSqlStatment(string tableName, SqlStringTypes type, object[] args)
        {
            if ((type == SqlStringTypes.Insert))
            {
                return base.GetSqlStatment(tableName, type, args);
            }
            else
            {
                object[] tmpArgs = new object[] { AppId };
                if ((args != null))
                {
                    object[] newArgs = tmpArgs.Concat(args).ToArray();
                    return base.GetSqlStatment(tableName, type, newArgs);
                }
                else
                {
                    return base.GetSqlStatment(tableName, type, tmpArgs);
                }
            }
        }

        /// <summary>
        /// Statements chosen by a custom suffix always get AppId in front, whatever they do, in the
        /// same way as the non-insert case above.
        /// </summary>
        protected override string GetSqlStatment(string tableName, string customSuffix, object[] args)
        {
            object[] tmpArgs = new object[] { AppId };
            if ((args != null))
            {
                object[] newArgs = tmpArgs.Concat(args).ToArray();
                return base.GetSqlStatment(tableName, customSuffix, newArgs);
            }
            else
            {
                return base.GetSqlStatment(tableName, customSuffix, tmpArgs);
            }
        }

        /// <summary>
        /// The connection's exact runtime type picks the adapter, so a type derived from one of the
        /// three connection classes is not matched and ends in the exception. tx is cast to the
        /// matching transaction type; a null tx casts to null.
        /// </summary>
        protected override DataTable LoadFromTable(DataTable dt, string sql, object conn, object tx, System.Data.MissingSchemaAction missingSchemaAction, bool acceptChanges)
        {
            if ((typeof(SqlConnection) == conn.GetType()))
            {
                return SqlAdapter.LoadFromTable(dt, sql, (SqlConnection)conn, (SqlTransaction)tx, missingSchemaAction, acceptChanges);
            }
            if ((typeof(OdbcConnection) == conn.GetType()))
            {
                return OdbcAdapter.LoadFromTable(dt, sql, (OdbcConnection)conn, (OdbcTransaction)tx, missingSchemaAction, acceptChanges);
            }
            if ((typeof(OleDbConnection) == conn.GetType()))
            {
                return OleDbAdapter.LoadFromTable(dt, sql, (OleDbConnection)conn, (OleDbTransaction)tx, missingSchemaAction, acceptChanges);
            }
            throw new InvalidOperationException("Unbekannter Connection Typ");
        }

        /// <summary>
        /// Same dispatch as above, filling the named table inside a DataSet.
        /// </summary>
        protected override DataSet LoadFromTable(DataSet ds, string tableName, string sql, object conn, object tx, System.Data.MissingSchemaAction missingSchemaAction, bool acceptChanges)
        {
            if ((typeof(SqlConnection) == conn.GetType()))
            {
                return SqlAdapter.LoadFromTable(ds, tableName, sql, (SqlConnection)conn, (SqlTransaction)tx, missingSchemaAction, acceptChanges);
            }
            if ((typeof(OdbcConnection) == conn.GetType()))
            {
                return OdbcAdapter.LoadFromTable(ds, tableName, sql, (OdbcConnection)conn, (OdbcTransaction)tx, missingSchemaAction, acceptChanges);
            }
            if ((typeof(OleDbConnection) == conn.GetType()))
            {
                return OleDbAdapter.LoadFromTable(ds, tableName, sql, (OleDbConnection)conn, (OleDbTransaction)tx, missingSchemaAction, acceptChanges);
            }
            throw new InvalidOperationException("Unbekannter Connection Typ");
        }

        /// <summary>
        /// Same dispatch; returns the adapter's result and passes conflictOption and sourceIdx
        /// through unchanged.
        /// </summary>
        protected override bool StoreTable(DataTable dataTable, string sql, ConflictOption conflictOption, object conn, object tx, int sourceIdx)
        {
            if ((typeof(SqlConnection) == conn.GetType()))
            {
                return SqlAdapter.StoreTable(dataTable, sql, conflictOption, (SqlConnection)conn, (SqlTransaction)tx, sourceIdx);
            }
            if ((typeof(OdbcConnection) == conn.GetType()))
            {
                return OdbcAdapter.StoreTable(dataTable, sql, conflictOption, (OdbcConnection)conn, (OdbcTransaction)tx, sourceIdx);
            }
            if ((typeof(OleDbConnection) == conn.GetType()))
            {
                return OleDbAdapter.StoreTable(dataTable, sql, conflictOption, (OleDbConnection)conn, (OleDbTransaction)tx, sourceIdx);
            }
            throw new InvalidOperationException("Unbekannter Connection Typ");
        }

        /// <summary>
        /// Same dispatch; returns the adapter's affected-row count.
        /// </summary>
        protected override int ExecuteNonQuery(string sqlStr, object conn, object tx, int commandTimeout)
        {
            if ((typeof(SqlConnection) == conn.GetType()))
            {
                return SqlAdapter.ExecuteNonQuery(sqlStr, (SqlConnection)conn, (SqlTransaction)tx, commandTimeout);
            }
            if ((typeof(OdbcConnection) == conn.GetType()))
            {
                return OdbcAdapter.ExecuteNonQuery(sqlStr, (OdbcConnection)conn, (OdbcTransaction)tx, commandTimeout);
            }
            if ((typeof(OleDbConnection) == conn.GetType()))
            {
                return OleDbAdapter.ExecuteNonQuery(sqlStr, (OleDbConnection)conn, (OleDbTransaction)tx, commandTimeout);
            }
            throw new InvalidOperationException("Unbekannter Connection Typ");
        }

        /// <summary>
        /// Same dispatch; returns the adapter's first-cell value.
        /// </summary>
        protected override object ExecuteScalar(string sqlStr, object conn, object tx, int commandTimeout)
        {
            if ((typeof(SqlConnection) == conn.GetType()))
            {
                return SqlAdapter.ExecuteScalar(sqlStr, (SqlConnection)conn, (SqlTransaction)tx, commandTimeout);
            }
            if ((typeof(OdbcConnection) == conn.GetType()))
            {
                return OdbcAdapter.ExecuteScalar(sqlStr, (OdbcConnection)conn, (OdbcTransaction)tx, commandTimeout);
            }
            if ((typeof(OleDbConnection) == conn.GetType()))
            {
                return OleDbAdapter.ExecuteScalar(sqlStr, (OleDbConnection)conn, (OleDbTransaction)tx, commandTimeout);
            }
            throw new InvalidOperationException("Unbekannter Connection Typ");
        }
        #endregion

        #region Report Data Connection

        /// <summary>
        /// When true, the report-data properties use only their in-memory fields, and the
        /// main-connection change notifications write nothing to the registry.
        /// </summary>
        public bool DoNotStoreInRegistry { get; set; }

        public ProviderName RepDataProviderName
        {
            get
            {
                // Every get re-reads the registry and overwrites the field, so a value assigned
                // while DoNotStoreInRegistry was true is replaced by the registry value once the
                // flag turns false.
                if (!DoNotStoreInRegistry)
                {
                    _RepDataProviderName = RegistryFunctions.GetRepSrvProviderFromRegistry(true);
                }

                return _RepDataProviderName;
            }

            set
            {
                // Compared against the field, which holds the value from the last get or set.
                if (!object.Equals(_RepDataProviderName, value))
                {
                    OnPropertyChanging("RepDataProviderName");
                    _RepDataProviderName = value;
                    if (!DoNotStoreInRegistry)
                    {
                        RegistryFunctions.SetRepSrvProviderToRegistry(value, true);
                    }

                    OnPropertyChanged("RepDataProviderName");

                    
                }
            }
        }

        public string RepDataConnectionString
        {
            get
            {
                if (!DoNotStoreInRegistry)
                {
                    _RepDataConnectionString = RegistryFunctions.GetRepSrvConnStrFromRegistry(true);
                }
                return _RepDataConnectionString;
            }

            set
            {
                // string.Equals here is ordinal and case-sensitive, so a change in letter case
                // alone counts as a change and is written.
                if (!string.Equals(_RepDataConnectionString, value))
                {
                    OnPropertyChanging("RepDataConnectionString");
                    _RepDataConnectionString = value;
                    if (!DoNotStoreInRegistry)
                    {
                        RegistryFunctions.SetRepSrvConnStrToRegistry(value, true);
                    }

                    OnPropertyChanged("RepDataConnectionString");


                }
            }
        }

        /// <summary>
        /// Base notifications for "ProviderName" and "ConnectionString" write the main
        /// (non-report-data) values to the registry before the base raises the event; the
        /// report-data properties notify under their own names, which fall through this switch, so
        /// they are not written twice.
        /// </summary>
        protected override void OnPropertyChanged(string propertyName)
        {
            switch (propertyName)
            {
                case "ProviderName":
                    {
                        if ((!DoNotStoreInRegistry))
                        {
                            RegistryFunctions.SetRepSrvProviderToRegistry(ProviderName, false);
                        }

                        break;
                    }

                case "ConnectionString":
                    {
                        if ((!DoNotStoreInRegistry))
                        {
                            RegistryFunctions.SetRepSrvConnStrToRegistry(ConnectionString, false);
                        }

                        break;
                    }
            }
            base.OnPropertyChanged(propertyName);
        }
        #endregion
    }
}
