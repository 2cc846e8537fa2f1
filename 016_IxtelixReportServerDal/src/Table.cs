/*
 * Provides two generic base classes for this module's entity tables: one plain, and one that also
 * takes a TManager passed to each base constructor. Both forward their constructor arguments to
 * DataTableObject from Ixtelix.Data. By sealing DataSet and Connection, both bind every instance
 * to the ReportServerDataSet singleton and its connection, so SQL building, row stamping and
 * adapter dispatch all go through that one object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Ixtelix.Data;

namespace Ixtelix.ReportServer.Dal
{
    /// <summary>
    /// Basisklasse für die Datenbankoperationen im Modul <see cref="N:Ixtelix.ReportServer.Dal">IXTELIX Report Server</see>.
    /// </summary>
    public class Table<T> : DataTableObject<T> where T : DataRowObject, new()
    {
       
        #region Constructer & Init

        /// <summary>
        /// No arguments, filter or sort; noLoadData is passed as false.
        /// </summary>
        protected Table() : base(null, null, null, false, false)
        {
        }

        /// <summary>
        /// Passes noLoadData through as the base's fourth argument; everything else stays empty.
        /// </summary>
        protected Table(bool noLoadData) : base(null, null, null, noLoadData, false)
        {
        }

        /// <summary>
        /// Forwards dbArgs, filterExpression and sort to the base unchanged.
        /// </summary>
        protected Table(object[] dbArgs, string filterExpression, string sort) : base(dbArgs, filterExpression, sort, false, false)
        {
        }


        protected Table(string filterExpression, string sort) : base(null, filterExpression, sort, false, false)
        {
        }

        /// <summary>
        /// Forwards to the base constructor that takes a list-producing function plus sort and a
        /// source table.
        /// </summary>
        protected Table(Func<IEnumerable<T>> getList, string sort, DataTableObject<T> sourceList) : base(getList, sort, sourceList)
        {
        }

        protected Table(IEnumerable<T> filteredList, string sort, DataTableObject<T> sourceList) : base(filteredList, sort, sourceList)
        {
        }

        [Obsolete()]
        protected Table(IEnumerable<T> list) : base(list, null)
        {
        }

        [Obsolete()]
        protected Table(IEnumerable<T> list, string sort) : base(list, sort)
        {
        }

        #endregion

        #region Properties

        /// <summary>
        /// Sealed so no derived table can use a connection other than the shared data set's.
        /// </summary>
        protected sealed override object Connection
        {
            get
            {
                return DataSet.Connection;
            }
        }

        /// <summary>
        /// Always the singleton, so every table of this module shares one data set, AppId and
        /// CurrentUser.
        /// </summary>
        protected sealed override BaseDataSet DataSet
        {
            get
            {
                return ReportServerDataSet.GetInstance;
            }
        }

        #endregion
    }

    /// <summary>
    /// Same as Table&lt;T&gt;, for row types that carry a TManager; the manager is handed to the
    /// base first in every constructor.
    /// </summary>
    public class Table<T, TManager> : DataTableObject<T, TManager> where T : DataRowObject<TManager>, new()
    {
        #region Constructer & Init

        protected Table(TManager manager) : base(manager, null, null, null, false, false)
        {
        }

        protected Table(TManager manager, bool noLoadData) : base(manager, null, null, null, noLoadData, false)
        {
        }

        protected Table(TManager manager, object[] dbArgs, string filterExpression, string sort) : base(manager, dbArgs, filterExpression, sort, false, false)
        {
        }

        /// <summary>
        /// Unlike its siblings, this constructor builds the base with only the manager and then
        /// calls Init with the filter and sort, so that setup runs in this constructor's body after
        /// base construction.
        /// </summary>
        protected Table(TManager manager, string filterExpression, string sort) : base(manager)
        {
            base.Init(manager, null, filterExpression, sort, false, false);
        }

        protected Table(TManager manager, Func<IEnumerable<T>> getList, string sort, DataTableObject<T> sourceList) : base(manager, getList, sort, sourceList)
        {
        }

        protected Table(TManager manager, IEnumerable<T> filteredList, string sort, DataTableObject<T> sourceList) : base(manager, filteredList, sort, sourceList)
        {
        }

        [Obsolete()]
        protected Table(TManager manager, IEnumerable<T> list) : base(manager, list, null)
        {
        }

        [Obsolete()]
        protected Table(TManager manager, IEnumerable<T> list, string sort) : base(manager, list, sort)
        {
        }

        #endregion

        #region Properties

        /// <summary>
        /// Sealed; always the shared data set's connection.
        /// </summary>
        protected sealed override object Connection
        {
            get
            {
                return DataSet.Connection;
            }
        }

        protected sealed override BaseDataSet DataSet
        {
            get
            {
                return ReportServerDataSet.GetInstance;
            }
        }

        #endregion
    }
}
