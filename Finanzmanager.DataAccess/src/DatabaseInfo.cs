using Finanzmanager.Contracts.Publictypes.Database;
using Microsoft.Practices.Unity;
using System;
using System.IO;

namespace Finanzmanager.DataAccess
{
    /// <summary>
    /// Holds the path and password of the open database and builds connection strings and encrypted
    /// passwords from them. Both values start empty, so connection strings built before they are
    /// set carry empty values.
    /// </summary>
    public class DatabaseInfo : IDisposable
    {
        #region Member
        private string _File = string.Empty;
        private string _Password = string.Empty;

        public DatabaseInfo()
        {

        }
        #endregion

        #region Event 
        /// <summary>
        /// Event which is triggered when one of the properties changes
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Triggers the PropertyChanged event
        /// </summary>
        /// <param name="Name">Name of the changed property</param>
        private void RaisePropertyChanged(string Name)
        {
            // Subscribers get this instance and the property name, not the standard
            // PropertyChangedEventArgs, because the event uses the delegate declared at the end of
            // this class.
            PropertyChanged?.Invoke(this, Name);
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets or sets an instance of the Microsoft.Practices.Unity.IUnityContainer class
        /// </summary>
        [Dependency]
        public IUnityContainer IUnityContainer
        {
            get; set;
        }
        /// <summary>
        /// Gets the maximum count of character in a password
        /// </summary>
        public int MaxPWLenght
        {
            // Fixed upper bound for password length. This class never checks Password against it.
            get
            {
                return 14;
            }
        }
        /// <summary>
        /// Gets or sets the password of the current database
        /// </summary>
        public string Password
        {
            get
            {
                return _Password;
            }
            set
            {
                // The event fires on every assignment, even when the new value equals the old one.
                _Password = value;
                RaisePropertyChanged(nameof(Password));
            }
        }
        /// <summary>
        /// Get all data of a database
        /// </summary>
        public Contracts.Publictypes.Database.DatabaseInfo Database
        {
            get
            {
                // Queries the database on every read, using whatever Password and File hold at
                // that moment. Callers that need several fields should read this once and keep the
                // result.
                return IUnityContainer.Resolve<Contracts.Database.IDatabase>().GetDatabaseInfos(Password, File);
            }
        }
        /// <summary>
        /// Gets the master password to change the password of a database
        /// </summary>
        internal string MasterPW
        {
            get
            {
                // Every encrypt and decrypt call below uses this same key. If it changes,
                // passwords already encrypted with the old value can no longer be decrypted by
                // GetDencryptedPassword.
                return "MASTER_PASSWORD_PLACEHOLDER";
            }
        }
        /// <summary>
        /// Gets the connection string for the database connection
        /// </summary>
        internal string Connection
        {
            get
            {
                // Rebuilt on every read, so a change to File or Password shows up in the next
                // connection without any cache to reset.
                return GetConnectionString();
            }
        }
        /// <summary>
        /// Gets or sets the file path of the database
        /// </summary>
        public string File
        {
            get
            {
                return _File;
            }
            set
            {
                _File = value;
                RaisePropertyChanged(nameof(File));
            }
        }
        /// <summary>
        /// Gets the file info of the current file
        /// </summary>
        public FileInfo FileInfo
        {
            get
            {
                // A null or empty path gives null rather than a FileInfo, so callers must check
                // the result.
                if (string.IsNullOrEmpty(File))
                {
                    return null;
                }
                return new FileInfo(File);
            }
        }
        /// <summary>
        /// Gets the folder path of the current file
        /// </summary>
        public string Folder
        {
            get
            {
                if (string.IsNullOrEmpty(File))
                {
                    return string.Empty;
                }
                // Unlike FileInfo, this returns an empty string rather than null when no file is
                // set.
                return new FileInfo(File).Directory.FullName;
            }
        }
        /// <summary>
        /// Gets  the name of the current file
        /// </summary>
        public string Name
        {
            get
            {
                if (string.IsNullOrEmpty(File))
                {
                    return string.Empty;
                }
                return new FileInfo(File).Name;
            }
        }
        /// <summary>
        /// Gets the database table name of accounts
        /// </summary>
        public static string TN_Accounts
        {
            get
            {
                // These table names are spliced directly into SQL text by the controllers, so they
                // must match the schema exactly.
                return "Accounts";
            }
        }
        /// <summary>
        /// Gets the database table name of account categories
        /// </summary>
        public static string TN_AccountCategories
        {
            get
            {
                return "AccountCategories";
            }
        }
        /// <summary>
        /// Gets the database table name of bank accounts
        /// </summary>
        public static string TN_BankAccounts
        {
            get
            {
                return "BankAccounts";
            }
        }
        /// <summary>
        /// Gets the database table name of bookings
        /// </summary>
        public static string TN_Bookings
        {
            get
            {
                return "Bookings";
            }
        }
        /// <summary>
        /// Gets the database table name of booking templates
        /// </summary>
        public static string TN_BookingTemplates
        {
            get
            {
                return "BookingTemplates";
            }
        }
        /// <summary>
        /// Gets the database table name of categories
        /// </summary>
        public static string TN_BookingCategories
        {
            get
            {
                return "BookingCategories";
            }
        }
        /// <summary>
        /// Gets the database table name of documents
        /// </summary>
        public static string TN_Documents
        {
            get
            {
                return "Documents";
            }
        }
        /// <summary>
        /// Gets the database table name of document files
        /// </summary>
        public static string TN_DocumentFiles
        {
            get
            {
                return "DocumentFiles";
            }
        }
        /// <summary>
        /// Gets the database table name of document categories
        /// </summary>
        public static string TN_DocumentCategories
        {
            get
            {
                return "DocumentCategories";
            }
        }
        /// <summary>
        /// Gets the database table name of regular bookings
        /// </summary>
        public static string TN_RegularBookings
        {
            get
            {
                return "RegularBookings";
            }
        }
        /// <summary>
        /// Gets the database table name of the bookings of regular bookings
        /// </summary>
        public static string TN_RegularBookingBookings
        {
            get
            {
                return "RegularBookingBookings";
            }
        }
        /// <summary>
        /// Gets the database table name of split booking entries
        /// </summary>
        public static string TN_SplitBookingEntries
        {
            get
            {
                return "SplitBookingEntries";
            }
        }
        /// <summary>
        /// Gets the database table name of tags
        /// </summary>
        public static string TN_Tags
        {
            get
            {
                return "Tags";
            }
        }
        /// <summary>
        /// Gets the database table name of tag relations
        /// </summary>
        public static string TN_TagRelations
        {
            get
            {
                return "TagRelations";
            }
        }
        /// <summary>
        /// Gets the database table name of users
        /// </summary>
        public static string TN_Users
        {
            get
            {
                // The property name and the table name differ here: users are stored in
                // "DatabaseUsers".
                return "DatabaseUsers";
            }
        }

        /// <summary>
        /// Gets the database table name of virtual folders
        /// </summary>
        public static string TN_VirtualFolder
        {
            get
            {
                return "VirtualFolders";
            }
        }
        #endregion

        #region Method
        /// <summary>
        /// Create a connection string for the current database
        /// </summary>
        /// <returns>Returns a connection string</returns>
        public string GetConnectionString()
        {
            // Values are inserted without quoting or escaping. A ';' in the path or password ends
            // that entry and starts a new key=value pair, so both must be free of ';'. Example:
            // File "C:\f.db" and Password "abc" give "Data Source=C:\f.db;Version=3;Password=abc".
            return string.Format("Data Source={0};Version=3;Password={1}", File, Password);
        }
        /// <summary>
        /// Create a connection string for the given database
        /// </summary>
        /// <param name="file">File path of database</param>
        /// <param name="password">Password of database</param>
        /// <returns>Returns a connection string</returns>
        public string GetConnectionString(string @file, string password)
        {
            // Same format as the parameterless overload, but it uses the arguments and leaves File
            // and Password unchanged, so another database can be addressed without touching the
            // current one.
            return string.Format("Data Source={0};Version=3;Password={1}", @file, password);
        }
        /// <summary>
        /// Gets the AES encrypted password of the current database
        /// </summary>
        /// <returns>Returns an AES encrypted password</returns>
        public string GetEncryptedPassword()
        {
            // Resolves IAES from the container on each call, so an IAES registration must exist
            // before this is used.
            return IUnityContainer.Resolve<Contracts.AES.IAES>().ConvertStringToAES(Password, MasterPW);
        }
        /// <summary>
        /// Gets the AES encrypted password of the given password
        /// </summary>
        /// <param name="password">Password to encrypt</param>
        /// <returns>Returns an AES encrypted password</returns>
        public string GetEncryptedPassword(string password)
        {
            return IUnityContainer.Resolve<Contracts.AES.IAES>().ConvertStringToAES(password, MasterPW);
        }
        /// <summary>
        /// Dencrypt the AES encrypted string into a string which can be read
        /// </summary>
        /// <param name="aes">AES encrypted string</param>
        /// <returns>Returns the AES dencrypted string</returns>
        public string GetDencryptedPassword(string aes)
        {
            // Reverses GetEncryptedPassword. This only works for strings that were encrypted with
            // the same MasterPW.
            return IUnityContainer.Resolve<Contracts.AES.IAES>().ConvertAESToString(aes, MasterPW);
        }
        #endregion

        #region   Methods - IDisposable Support
        /// <summary>
        /// The class holds no unmanaged resources, so there is nothing to release here.
        /// </summary>
        public void Dispose()
        {            
        }
        #endregion

        /// <summary>
        /// The signature passes the instance and the property name directly instead of EventArgs,
        /// so handlers cannot be shared with INotifyPropertyChanged.
        /// </summary>
        public delegate void PropertyChangedEventHandler(DatabaseInfo Instance, string Name);
    }
}
