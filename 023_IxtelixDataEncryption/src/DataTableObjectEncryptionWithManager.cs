/*
 * Table of encrypted rows that passes one TManager reference to every row it holds. The manager
 * lives in a non-serialized field. It is pushed to the rows after construction or Init over the
 * visible items, in OnFilledOriginalList over the original list, and in InsertItem for each row
 * added. The list-based constructors check their arguments, store the manager, give it to the rows
 * and then sort again.
 */
namespace Ixtelix.Data.Encryption
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Xml.Serialization;

    [Serializable]
    public abstract class DataTableObjectEncryption<T, TManager> : DataTableObjectEncryption<T> where T : DataRowObjectEncryption<TManager>, new()
    {
        [NonSerialized()]
        private TManager _manager;

        protected DataTableObjectEncryption(TManager manager) : base()
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            this._manager = manager;
        }

        protected DataTableObjectEncryption(TManager manager, object[] dbArgs, string filterExpression, string sort, bool noLoadData, bool forceRequery) : base()
        {
            // The virtual Init below checks the manager for null and loads the data.
            Init(manager, dbArgs, filterExpression, sort, noLoadData, forceRequery);
        }

        protected DataTableObjectEncryption(TManager manager, Func<IEnumerable<T>> getList, string sort, DataTableObject<T> sourceList) : base(getList, sort, sourceList)
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            if (getList == null)
            {
                throw new ArgumentNullException("getList");
            }

            if (sourceList == null)
            {
                throw new ArgumentNullException("sourceList");
            }

            // The base constructor has already filled the list while this field was still null, so
            // InsertItem passed those rows over; this pass gives them the manager.
            this._manager = manager;
            this.SetManager();
            this.ApplySort();
        }

        protected DataTableObjectEncryption(TManager manager, IEnumerable<T> filteredList, string sort, DataTableObject<T> sourceList) : base(filteredList, sort, sourceList)
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            if (filteredList == null)
            {
                throw new ArgumentNullException("filteredList");
            }

            if (sourceList == null)
            {
                throw new ArgumentNullException("sourceList");
            }

            this._manager = manager;
            this.SetManager();
            this.ApplySort();
        }

        [Obsolete()]
        protected DataTableObjectEncryption(TManager manager, IEnumerable<T> list, string sort) : base(list, sort)
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            if (list == null)
            {
                throw new ArgumentNullException("list");
            }

            this._manager = manager;
            this.SetManager();
            this.ApplySort();
        }

        /// <summary>
        /// Gets the manager.
        /// </summary>
        /// <value>The manager.</value>
        [XmlIgnore(), BrowsableAttribute(false), Obsolete("Bitte verwenden Sie ab sofort das Property \"Manager\"!\r\nPlease use the \"Manager\" property from now on!", false)]
        protected TManager Parent
        {
            get
            {
                return _manager;
            }
        }

        /// <summary>
        /// Gets the manager.
        /// </summary>
        /// <value>The manager.</value>
        [XmlIgnore(), BrowsableAttribute(false)]
        public TManager Manager
        {
            get
            {
                return _manager;
            }
        }


        protected virtual void Init(TManager manager, object[] dbArgs, string filterExpression, string sort, bool noLoadData, bool forceRequery, string dataTableName = "", bool filteringOnServer = false)
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            // The manager is stored before base.Init, so rows inserted or original lists filled
            // during loading already find it in InsertItem and OnFilledOriginalList.
            this._manager = manager;
            base.Init(dbArgs, filterExpression, sort, noLoadData, forceRequery, dataTableName, filteringOnServer, true);
            // Each visible row then gets the manager, and the filter is applied again.
            this.SetManager();
            this.ApplyFilter();
        }

        private void SetManager()
        {
            // Skipped for an empty list or while no manager is set, which also keeps the rows'
            // SetManager from throwing on null.
            if (this.Count != 0 && this._manager != null)
            {
                foreach (T item in this)
                {
                    item.SetManager(this._manager);
                }
            }
        }

        private void SetManagerOrigList()
        {
            // Same pass over base.OriginalList instead of the visible items.
            if (base.OriginalList.Count != 0 && this._manager != null)
            {
                foreach (T item in base.OriginalList)
                {
                    item.SetManager(this._manager);
                }
            }
        }

        protected override void OnFilledOriginalList()
        {
            // Without a manager only the base notification runs; with one, the original rows get
            // it and the filter is applied again before that notification.
            if (this._manager != null)
            {
                this.SetManagerOrigList();
                this.ApplyFilter();
            }

            base.OnFilledOriginalList();
        }

        protected override void InsertItem(int index, T item)
        {
            // Null items, and items inserted while no manager is set, are passed to the base
            // unchanged.
            if (item != null && this._manager != null)
            {
                item.SetManager(this._manager);
            }

            base.InsertItem(index, item);
        }
    }
}
