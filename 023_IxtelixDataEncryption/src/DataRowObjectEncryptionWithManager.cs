/*
 * Extends the encrypted row object with a reference to a manager of type TManager. The reference
 * is left out of binary and XML serialization and hidden from designers. It is exposed through
 * Manager and the obsolete Parent, and set either by a constructor or by SetManager, which the
 * table classes call for the rows they hold. ShallowCopy creates a new row of a derived type that
 * shares this manager.
 */
namespace Ixtelix.Data.Encryption
{
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Xml.Serialization;

    [Serializable]
    public abstract class DataRowObjectEncryption<TManager> : DataRowObjectEncryption
    {
        [NonSerialized]
        private TManager _manager;

        protected DataRowObjectEncryption()
            : base()
        {
        }

        /// <summary>
        /// The argument is stored as given, so this constructor accepts a null manager, while
        /// SetManager throws for null.
        /// </summary>
        protected DataRowObjectEncryption(TManager manager)
            : base()
        {
            this._manager = manager;
        }

        protected DataRowObjectEncryption(DataRow dataRow, TManager manager)
            : base(dataRow)
        {
            this.SetManager(manager);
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

        protected internal virtual void SetManager(TManager manager)
        {
            if (manager == null)
            {
                throw new ArgumentNullException("manager");
            }

            this._manager = manager;
        }

        public T ShallowCopy<T>() where T : DataRowObjectEncryption<TManager>, new()
        {
            bool changeEvent = this.RaiseChangeEvents;
            // Change events are switched off while properties are copied into the new row, and the
            // earlier setting is restored afterwards.
            this.RaiseChangeEvents = false;
            T result = new T();
            // The field is copied directly, so a null manager carries over without going through
            // SetManager's null check.
            result._manager = this._manager;
            this.CopyPrps(result);
            this.RaiseChangeEvents = changeEvent;
            return result;
        }
    }

}
