using Finanzmanager.Contracts.Database;
using Finanzmanager.DataAccess.Contract;
using Finanzmanager.DataAccess.Contract.Table;
using Finanzmanager.DataAccess.Controller;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;

namespace Finanzmanager.DataAccess
{
    /// <summary>
    /// Entry point for the table controllers. Each property resolves its controller from the
    /// container, and controllers raise journal events through this class.
    /// </summary>
    public class Main : IDisposable
    {

        #region Events
        /// <summary>
        /// The first parameter carries journal metadata such as id, action and name, and the second
        /// is the entry type ("booking" or "tag").
        /// </summary>
        public delegate void JournalInfoEventHandler(Dictionary<string, string> m, string t);
        public event JournalInfoEventHandler JournalInfo;
        #endregion
        #region Properties
        /// <summary>
        /// Filled in by Unity property injection. Every controller property below throws while this
        /// is still null.
        /// </summary>
        [Dependency]
        public IUnityContainer IUnityContainer
        {
            get; set;
        }
        #endregion
        #region Database controller
        /// <summary>
        /// Gets the account table controller
        /// </summary>
        public IAccount Account
        {
            get
            {
                // Resolves on every access, so whether two reads return the same instance depends
                // on the container registration.
                return IUnityContainer.Resolve<IAccount>();
            }
        }
        /// <summary>
        /// Gets the account category table controller
        /// </summary>
        public IAccountCategory AccountCategory
        {
            get
            {
                return IUnityContainer.Resolve<IAccountCategory>();
            }
        }
        /// <summary>
        /// Gets the booking table controller
        /// </summary>
        public IBooking Booking
        {
            get
            {
                return IUnityContainer.Resolve<IBooking>();
            }
        }
        /// <summary>
        /// Gets the bank account table controller
        /// </summary>
        public IBankAccount BankAccount
        {
            get
            {
                return IUnityContainer.Resolve<IBankAccount>();
            }
        }
        /// <summary>
        /// Gets the category table controller
        /// </summary>
        public ICategory Category
        {
            get
            {
                return IUnityContainer.Resolve<ICategory>();
            }
        }
        /// <summary>
        /// Gets the user table controller
        /// </summary>
        public IUser User
        {
            get
            {
                return IUnityContainer.Resolve<IUser>();
            }
        }
        /// <summary>
        /// Gets the booking template table controller
        /// </summary>
        public IBookingTemplate BookingTemplate
        {
            get
            {
                return IUnityContainer.Resolve<IBookingTemplate>();
            }
        }
        /// <summary>
        /// Gets the regular booking table controller
        /// </summary>
        public IRegularBooking RegularBooking
        {
            get
            {
                return IUnityContainer.Resolve<IRegularBooking>();
            }
        }
        /// <summary>
        /// Gets the document category table controller
        /// </summary>
        public IDocumentCategory DocumentCategory
        {
            get
            {
                return IUnityContainer.Resolve<IDocumentCategory>();
            }
        }
        /// <summary>
        /// Gets the document table controller
        /// </summary>
        public IDocument Document
        {
            get
            {
                return IUnityContainer.Resolve<IDocument>();
            }
        }
        /// <summary>
        /// Gets the split booking entry table controller
        /// </summary>
        public ISplitBookingEntry SplitBookingEntry
        {
            get
            {
                return IUnityContainer.Resolve<ISplitBookingEntry>();
            }
        }
        /// <summary>
        /// Gets the regular booking bookings table controller
        /// </summary>
        public IRegularBookingBooking RegularBookingBooking
        {
            get
            {
                return IUnityContainer.Resolve<IRegularBookingBooking>();
            }
        }
        /// <summary>
        /// Gets the tag relation table controller
        /// </summary>
        public ITagRelation TagRelation
        {
            get
            {
                return IUnityContainer.Resolve<ITagRelation>();
            }
        }
        /// <summary>
        /// Gets the tag table controller
        /// </summary>
        public ITag Tags
        {
            get
            {
               // The property is named Tags although its type is ITag. ControllerBase calls it by
               // this name.
               return IUnityContainer.Resolve<ITag>();
            }
        }
        /// <summary>
        /// Gets the virtual folder table controller
        /// </summary>
        public IVirtualFolder VirtualFolders
        {
            get
            {
                return IUnityContainer.Resolve<IVirtualFolder>();
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Checks whether the database information is registered in the container
        /// </summary>
        /// <param name="Connection">Connection string of the database</param>
        public void UpdateDatabaseConnection(string Connection)
        {
            if (IUnityContainer.IsRegistered(typeof(DatabaseInfo)))
            {

            }
        }
        #endregion

        #region RaiseJournalEvent
        /// <summary>
        /// Send information to the journal trigger method
        /// </summary>
        /// <param name="meta">Meta of the journal entry</param>
        /// <param name="type">Type of the journal entry</param>
        internal void RaiseJournalInfoEvent(Dictionary<string, string> meta, string type)
        {
            // With no subscribers, the call does nothing and the journal data is dropped.
            JournalInfo?.Invoke(meta, type);
        }
        #endregion

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
            }
            // The flag is set even though nothing is released, so repeated Dispose calls stay
            // harmless.
            disposedValue = true;
        }
        public void Dispose()
        {
            Dispose(true);
            // Nothing is collected at finalization here, but this is kept so that derived types
            // can add a finalizer.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
