/*
 * Stores string values and the public properties of objects in one XML file, addressing elements
 * by slash-separated, lower-cased paths below a database.content element of the root. Reads go
 * through GetXDocument, which keeps an in-memory XDocument and reloads it only when the file on
 * disk was written after the last load or save, falling back to embedded default content when the
 * file is missing or lacks the expected info elements. Writes edit that document, then
 * UpdateDatabaseCache stamps lastchanged, copies it into a save snapshot and restarts a 500 ms
 * timer whose Elapsed handler runs WriteXmlToFile. Saving is coordinated with other instances
 * through a ".lck" file beside the database that holds the writing instance's id, and Dispose
 * saves a change still waiting on the timer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.Utilities.XDB.Model;

namespace Finanzmanager.Utilities.XDB
{
    /// <summary>
    /// Changes live in memory until the timer fires or a persistent Insert saves them; Dispose
    /// writes out a change whose timer is still running, so it should be called before the process
    /// ends.
    /// </summary>
    public class Provider : IDisposable
    {
        #region Constants

        /// <summary>
        /// Every public path is prefixed with this segment and then lower-cased, so callers address
        /// elements relative to the database.content child of the root element.
        /// </summary>
        private const string CONTENT_PATH = "database.content";

        #endregion Constants

        #region Fields

        /// <summary>
        /// An empty name makes Database return null, which VerifyDatabase turns into an exception
        /// on the first read or write.
        /// </summary>
        private string _DatabaseFileName = string.Empty;
        /// <summary>
        /// Created lazily by the WriteXmlToFileTimer property; use that property rather than this
        /// field.
        /// </summary>
        private System.Timers.Timer _WriteXmlToFileTimer;
        /// <summary>
        /// Each cache update restarts the countdown, so a burst of writes closer together than 500
        /// ms is saved once, 500 ms after the last of them.
        /// </summary>
        private TimeSpan _XmlWriterTimeout = new TimeSpan(0, 0, 0, 0, 500);
        /// <summary>
        /// Set for the whole run of WriteXmlToFile; the timer handler and WriteXmlToFile itself
        /// return without saving while it is true, and Dispose waits on it.
        /// </summary>
        private bool _XmlWriterBusy = false;
        /// <summary>
        /// Serialises replacing the cache and snapshot in UpdateDatabaseCache against saving the
        /// snapshot in WriteXmlToFile.
        /// </summary>
        private readonly object _XmlCacheLock = new object();
        /// <summary>
        /// Null until the first UpdateDatabaseCache; WriteXmlToFile saves this copy, not XmlCache.
        /// </summary>
        private XDocument _XmlSaveSnapshot;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Uses a file below the folder named by the AppData environment variable; the chained
        /// constructor already assigns InstanceId, and the body assigns a second GUID that replaces
        /// it.
        /// </summary>
        public Provider() : this(Path.Combine(Environment.GetEnvironmentVariable("AppData"), "SybeTro\\xDbProvider.db")) { InstanceId = Guid.NewGuid().ToString(); }

        /// <summary>
        /// The path is not checked or touched here; the first read or write resolves it. InstanceId
        /// is a new GUID per instance and is written into the lock file so this instance can
        /// recognise its own lock.
        /// </summary>
        public Provider(string Filepath)
        {
            InstanceId = Guid.NewGuid().ToString();
            this._DatabaseFileName = Filepath;
        }

        #endregion Constructors

        #region Properties

        /// <summary>
        /// Manages or retrieves the the database file.
        /// </summary>
        /// <value>The database.</value>
        public FileInfo Database
        {
            get
            {
                if(string.IsNullOrEmpty(_DatabaseFileName)) return null;

                // A new FileInfo on every access, so Exists and LastWriteTime reflect the disk at
                // the time each caller asks.
                return new FileInfo(_DatabaseFileName);
            }
        }

        private string InstanceId { get; }
        private XDocument XmlCache { get; set; }
        /// <summary>
        /// Disk write time seen after the last load or save; GetXDocument reloads when the file is
        /// newer, which picks up writes by other processes.
        /// </summary>
        private DateTime? LastXmlWriteTimeStamp { get; set; }

        private System.Timers.Timer WriteXmlToFileTimer
        {
            get
            {
                if(this._WriteXmlToFileTimer == null)
                {
                    // Created disabled; UpdateDatabaseCache starts it and WriteXmlToFile stops it,
                    // so it fires once per burst of changes even though the timer repeats by
                    // default.
                    _WriteXmlToFileTimer = new System.Timers.Timer() { Interval = this._XmlWriterTimeout.TotalMilliseconds, Enabled = false };
                    _WriteXmlToFileTimer.Elapsed += (o, e) =>
                                                    {
                                                        // If function is still getting executed and runs into the next timeout,
                                                        // skip the current one

                                                        if(this._XmlWriterBusy == false)
                                                        { this.WriteXmlToFile(); }
                                                    };
                }

                return this._WriteXmlToFileTimer;
            }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Insert and APPEND share the value 1 and Update is 2. Insert always appends a new child
        /// element, while Update reuses the first existing child of that name and appends only when
        /// none exists.
        /// </summary>
        public enum EWriteAction { Insert = 1, Update, APPEND = Insert }

        /// <summary>
        /// Reads database.info/version from the root, outside database.content, and parses it with
        /// Version.TryParse, so text like "1.2.3" succeeds. A missing element, empty text or
        /// unparsable text all end as an Exception wrapping the specific cause.
        /// </summary>
        public Version GetVersion()
        {
            try
            {
                XDocument lXDocument = this.GetXDocument();
                XElement  lXElement  = this.GetxElement(lXDocument.Root, "database.info/version");

                if(lXElement == null) { throw new NullReferenceException("'version' section not found in database!"); }
                if(string.IsNullOrEmpty(lXElement.Value)) { throw new NullReferenceException("No version info found!"); }
                if(!Version.TryParse(lXElement.Value, out Version lVersion))
                { throw new Exception($"Version couldn't parsed!"); }

                return lVersion;
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [GetVersion]!", e); }
        }

        /// <summary>
        /// Inserts the specified x path.
        /// </summary>
        /// <param name="key">The xPath, where to save the value.</param>
        /// <param name="value">The value to save.</param>
        /// <returns>True, if successfull</returns>
        /// <exception cref="System.Exception">
        /// Error in Methode [Insert]!
        /// </exception>
        public bool Insert(string key, string value)
        {
            try
            {
                XDocument lXDocument = this.GetXDocument();
                // The whole path is lower-cased, so "Settings/Theme" becomes
                // "database.content/settings/theme" and elements written with upper-case names by
                // other means are not found.
                key = $"{Provider.CONTENT_PATH}/{key}".ToLower();

                // With creation enabled, every missing segment of the path is added, so after this
                // the element exists unless a segment is empty, which throws.
                if(this.VerifyxElement(lXDocument.Root, key, true))
                {
                    XElement lXElement = this.GetxElement(lXDocument.Root, key);

                    if(lXElement == null) { throw new NullReferenceException("Node das not exist!"); }
                    // An unchanged value returns true without touching the cache or starting the
                    // timer.
                    if(lXElement.Value != value)
                    {
                        lXElement.Value = value;
                        return this.UpdateDatabaseCache(lXDocument);
                    }

                    return true;
                }

                throw new Exception("Colud not store values into database! Node does not exist!");
            }
            catch(Exception e)
            { throw new Exception(@"Error in Methode [Insert]!", e); }
        }

        /// <summary>
        /// Inserts the specified caller.
        /// </summary>
        /// <param name="Caller">The caller.</param>
        /// <param name="xPath">The xPath, where to save the value.</param>
        /// <param name="Name">The name of the element in the xDB</param>
        /// <param name="Value">The object to save.</param>
        /// <param name="RemoveMissingProperties">if set to <c>true</c> [remove missing properties].</param>
        /// <returns>True, if successfull</returns>
        public bool Insert(object Caller, string xPath, string Name, object Value, EWriteAction Action = EWriteAction.Update, bool RemoveMissingProperties = false)
        {
            try
            {
                // A null caller or empty path returns false instead of throwing.
                if(Caller == null || string.IsNullOrEmpty(xPath)) { return false; }

                // The caller's runtime type name, without namespace, becomes the first segment
                // below database.content; a caller of type Account with path "items" writes below
                // "account/items".
                xPath = $"{Caller.GetType().Name}/{xPath}".ToLower();
                // UpdateXElementValues reflects on the runtime type of the object it receives, so
                // the stored child elements are the public properties of the
                // ValueContainer<object> wrapper, not of Value itself.
                return this.Insert(xPath, Name, new ValueContainer<object>(Value), Action, RemoveMissingProperties);
            }
            catch(Exception e)
            { throw new Exception(@"Error in Methode [Insert]!", e); }
        }

        /// <summary>
        /// Inserts the specified x path.
        /// </summary>
        /// <param name="xPath">The xPath, where to save the value.</param>
        /// <param name="Name">The name of the element in the xDB</param>
        /// <param name="Value">The object to save.</param>
        /// <param name="RemoveMissingProperties">if set to <c>true</c> [remove missing properties].</param>
        /// <returns>True, if successfull</returns>
        /// <exception cref="System.Exception">
        /// Not all necessary fields set!
        /// or
        /// Source node does not exist!
        /// or
        /// Colud not store values into database! Node does not exist!
        /// or
        /// Error in Methode [Insert]!
        /// </exception>
        public bool Insert(string xPath, string Name, object Value, EWriteAction Action = EWriteAction.Update, bool RemoveMissingProperties = false)
        {
            try
            {
                // Value and Name are required; a failure here is rethrown by the catch below
                // wrapped as "Error in Methode [Insert]!". xPath is not checked at this point.
                if(Value == null || string.IsNullOrEmpty(Name) || string.IsNullOrEmpty(Name))
                { throw new NullReferenceException("Not all necessary fields set!"); }

                XDocument lXDocument = this.GetXDocument();
                // Only the path is lower-cased; Name is used as given, so later Update, Delete and
                // filtered reads must pass the same casing because Elements(Name) compares names
                // exactly.
                xPath = $"{Provider.CONTENT_PATH}/{xPath}".ToLower();

                if(this.VerifyxElement(lXDocument.Root, xPath, true))
                {
                    XElement lXElement = this.GetxElement(lXDocument.Root, xPath);

                    if(lXElement == null) { throw new NullReferenceException("Source node does not exist!"); }
                    // With Insert, or when no child of that name exists, a new child is appended;
                    // three Insert calls with Name "entry" leave three sibling entry elements.
                    if(Action == EWriteAction.Insert || lXElement.Element(Name) == null)
                    {
                        XElement lSubXElement = new XElement(Name);
                        lXElement.Add(lSubXElement);
                        lXElement = lSubXElement;
                    }
                    else
                    {
                        // Reached only when a direct child named Name exists; the first such child
                        // is reused and overwritten.
                        lXElement = this.GetxElement(lXElement, Name);
                    }

                    // Writes each public property as a lower-cased child of the target element,
                    // optionally dropping children that match no property.
                    lXElement = this.UpdateXElementValues(lXElement, Value, RemoveMissingProperties);

                    return this.UpdateDatabaseCache(lXDocument);
                }

                throw new Exception("Colud not store values into database! Node does not exist!");
            }
            catch(Exception e)
            { throw new Exception(@"Error in Methode [Insert]!", e); }
        }

        /// <summary>
        /// Inserts like Insert(xPath, Name, Value, Action); a persistent write is saved to the file at once.
        /// </summary>
        public bool Insert(string key, string dataType, object meta, EWriteAction writeAction, bool persistent, bool RemoveMissingProperties = false)
        {
            // On success a persistent write saves at once, stopping the timer and writing the
            // snapshot just taken; an error while saving propagates to the caller. If a timer save
            // is already running, WriteXmlToFile returns without saving.
            bool lResult = this.Insert(key, dataType, meta, writeAction, RemoveMissingProperties);
            if(lResult && persistent) { this.WriteXmlToFile(); }
            return lResult;
        }

        /// <summary>
        /// Same as the full overload with RemoveMissingProperties set to false.
        /// </summary>
        public int Update(Where where, string tableName, string dataType, object meta) { return this.Update(where, tableName, dataType, meta, false); }

        /// <summary>
        /// Finds the parent at xPath without creating it, so a missing parent throws. Direct
        /// children named Name for which Where.IsMatch returns true are overwritten in place with
        /// Value's properties, and the count of updated elements is returned; 0 means nothing
        /// matched and the cache was left untouched.
        /// </summary>
        public int Update(Where Where, string xPath, string Name, object Value, bool RemoveMissingProperties = false)
        {
            try
            {
                List <XElement> lXElements = new List <XElement>();
                if(Value == null || string.IsNullOrEmpty(Name) || string.IsNullOrEmpty(Name))
                { throw new NullReferenceException("Not all necessary fields set!"); }

                XDocument lXDocument = this.GetXDocument();
                xPath = $"{Provider.CONTENT_PATH}/{xPath}".ToLower();

                XElement lXElement = this.GetxElement(lXDocument.Root, xPath);
                if(lXElement == null) { throw new NullReferenceException("Source node does not exist!"); }

                // Matches are collected before any is changed, so editing one cannot alter which
                // elements the match test sees.
                foreach(var lItemXElement in lXElement.Elements(Name))
                {
                    if(Where.IsMatch(lItemXElement)) { lXElements.Add(lItemXElement); }
                }

                lXElements.ForEach(lxElement =>
                {
                    lxElement = this.UpdateXElementValues(lxElement, Value, RemoveMissingProperties);
                });

                if(lXElements.Count > 0)
                {
                    if(this.UpdateDatabaseCache(lXDocument)) { return lXElements.Count; }
                    else
                    { throw new Exception("Unable to save database!"); }
                }

                return 0;
            }
            catch(Exception e)
            { throw new Exception("An error occurred while updating the database!", e); }
        }

        /// <summary>
        /// Gets the values below the caller's node.
        /// </summary>
        /// <param name="Caller">The caller.</param>
        /// <param name="xPath">The x path.</param>
        /// <returns>The values</returns>
        /// <exception cref="System.Exception">Error in Methode [ReadValue(Of T)]!</exception>
        public List <object> ReadValues(object Caller, string xPath)
        {
            try
            {
                // A null caller gives null, not an empty list.
                if(Caller == null) { return null; }

                xPath = Convert.ToString($"{Caller.GetType().Name}/{xPath}".ToLower());
                return this.ReadValues(xPath);
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [ReadValue(Of T)]!", e); }
        }

        /// <summary>
        /// Each direct child of the element at the path becomes one object whose Name is the
        /// child's local name and whose members come from SetKeyValueMember with each grandchild's
        /// name and text. For
        /// &lt;accounts&gt;&lt;entry&gt;&lt;id&gt;1&lt;/id&gt;&lt;/entry&gt;&lt;/accounts&gt; and
        /// table "accounts", one object named "entry" with id "1" is returned. All values stay
        /// strings; a missing path gives an empty list.
        /// </summary>
        public List <dynamic> ReadValues(string tableName)
        {
            try
            {
                List <dynamic> Values = new List <dynamic>();

                XDocument lXDocument = this.GetXDocument();
                string xPath = $"{Provider.CONTENT_PATH}/{tableName}".ToLower();

                List <XElement> lXElements = this.GetxElements(lXDocument.Root, xPath);
                if(lXElements.Count > 0)
                {
                    lXElements.ForEach(lxElement =>
                    {
                        dynamic lObject = new DynamicObject();
                        lObject.Name = lxElement.Name.LocalName.ToString();

                        foreach(XElement lSubXElement in lxElement.Elements())
                        {
                            lObject.SetKeyValueMember(lSubXElement.Name.LocalName, lSubXElement.Value);
                        }

                        Values.Add(lObject);
                    });

                    return Values;
                }

                return new List <dynamic>();
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [List<dynamic> ReadValues]!", e); }
        }

        /// <summary>
        /// Like the unfiltered overload, but only children named dataType that Where.IsMatch
        /// accepts are returned. A missing table yields an empty list, whereas Update and Delete
        /// throw for a missing parent.
        /// </summary>
        public List <object> ReadValues(Where where, string tableName, string dataType)
        {
            try
            {
                List <dynamic> Values = new List <dynamic>();

                XDocument lXDocument = this.GetXDocument();
                string xPath = $"{Provider.CONTENT_PATH}/{tableName}".ToLower();

                XElement lXElement = this.GetxElement(lXDocument.Root, xPath);
                if(lXElement == null) { return new List <dynamic>(); }

                foreach(var lItemXElement in lXElement.Elements(dataType))
                {
                    if(where.IsMatch(lItemXElement))
                    {
                        dynamic lObject = new DynamicObject();
                        lObject.Name = lItemXElement.Name.LocalName.ToString();

                        foreach(XElement lSubXElement in lItemXElement.Elements())
                        {
                            lObject.SetKeyValueMember(lSubXElement.Name.LocalName, lSubXElement.Value);
                        }

                        Values.Add(lObject);
                    }
                }

                return Values;
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [List<dynamic> ReadValues(Where)]!", e); }
        }

        /// <summary>
        /// Empty or missing text gives default(T), for example 0 for int. Otherwise the trimmed
        /// text goes through Convert.ChangeType with the current culture, so " 42 " becomes 42, and
        /// text that cannot be converted throws wrapped in an Exception.
        /// </summary>
        public T ReadValue <T>(string xPath)
        {
            try
            {
                string lValue = this.ReadValue(xPath);
                if(string.IsNullOrEmpty(lValue))
                {
                    return default(T);
                }

                var lConvVal = Convert.ChangeType(lValue.Trim(), typeof(T));
                return (T)lConvVal;
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [ReadValue(Of T)]!", e); }
        }

        public string ReadValue(object Caller, string xPath)
        {
            try
            {
                // A null caller or empty path returns null, the same result as a missing element.
                if(Caller == null || string.IsNullOrEmpty(xPath)) { return null; }

                xPath = Convert.ToString($"{Caller.GetType().Name}/{xPath}".ToLower());
                return this.ReadValue(xPath);
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [ReadValue]!", e); }
        }

        /// <summary>
        /// Gets the value.
        /// </summary>
        /// <param name="xPath">The xPath to the value.</param>
        /// <returns>The value, or null if the node does not exist</returns>
        /// <exception cref="System.Exception">Error in Methode [ReadValue]!</exception>
        public string ReadValue(string xPath)
        {
            // XElement.Value joins the text of all descendants, so reading a record element rather
            // than one of its property elements returns its property values run together.
            try
            {
                XDocument lXDocument = this.GetXDocument();
                xPath = Convert.ToString($"{Provider.CONTENT_PATH}/{xPath}".ToLower());

                XElement lXElement = this.GetxElement(lXDocument.Root, xPath);
                if(lXElement == null) { return null; }

                return lXElement.Value;
            }
            catch(Exception e)
            { throw new Exception("Error in Methode [ReadValue]!", e); }
        }

        /// <summary>
        /// Deletes the specified x path.
        /// </summary>
        /// <param name="xPath">The x path.</param>
        /// <returns></returns>
        /// <exception cref="System.Exception">
        /// Not all necessary fields set!
        /// or
        /// Source node does not exist!
        /// or
        /// Unable to save database!
        /// or
        /// An error occurred while deleting value!
        /// </exception>
        public bool Delete(object Caller, Where Where, string xPath, string Name)
        {
            // No try block here; errors arrive already wrapped by the inner Delete. xPath and Name
            // map to that method's tableName and dataType.
            if(Caller == null || string.IsNullOrEmpty(xPath)) { return false; }

            xPath = $"{Caller.GetType().Name}/{xPath}".ToLower();
            return this.Delete(Where, xPath, Name);
        }

        /// <summary>
        /// Removes the direct children named dataType that Where.IsMatch accepts under tableName,
        /// which must already exist or the call throws. It returns true also when nothing matched,
        /// in which case the cache is not updated and no save is scheduled.
        /// </summary>
        public bool Delete(Where where, string tableName, string dataType)
        {
            try
            {
                List <XElement> lXElements = new List <XElement>();
                if(string.IsNullOrEmpty(dataType) || string.IsNullOrEmpty(dataType))
                { throw new NullReferenceException("Not all necessary fields set!"); }

                XDocument lXDocument = this.GetXDocument();
                string xPath = $"{Provider.CONTENT_PATH}/{tableName}".ToLower();

                XElement lXElement = this.GetxElement(lXDocument.Root, xPath);
                if(lXElement == null) { throw new NullReferenceException("Source node does not exist!"); }

                // Matches are collected first because removing elements while enumerating the lazy
                // Elements() sequence would change the sequence mid-iteration.
                foreach(var lItemXElement in lXElement.Elements(dataType))
                {
                    if(where.IsMatch(lItemXElement)) { lXElements.Add(lItemXElement); }
                }

                lXElements.ForEach(lxElement =>
                {
                    lxElement.Remove();
                });

                if(lXElements.Count > 0)
                {
                    if(this.UpdateDatabaseCache(lXDocument)) { return true; }
                    else
                    { throw new Exception("Unable to save database!"); }
                }

                return true;
            }
            catch(Exception e)
            { throw new Exception("An error occurred while deleting value!", e); }
        }

        /// <summary>
        /// Loads the default_database.xml embedded resource and sets create to the current date and
        /// time and lastchanged to the current tick count. The date text follows the current
        /// culture. The resource must contain database/database.info/create and lastchanged, or
        /// SelectSingleNode returns null and the assignment throws.
        /// </summary>
        private XDocument GetDefaultDatabaseContent()
        {
            var lReader = Assembly.GetExecutingAssembly().GetManifestResourceStream($"Finanzmanager.Utilities.XDB.Resources.default_database.xml");
            if(lReader == null) { throw new NullReferenceException("Unable to load default database stream!"); }

            XmlDocument lDefaultXml = new XmlDocument();
            lDefaultXml.Load(lReader);

            lDefaultXml.SelectSingleNode(@"database/database.info/create").InnerText      = $"{DateTime.Now.ToShortDateString()}T{DateTime.Now.ToLongTimeString()}";
            lDefaultXml.SelectSingleNode(@"database/database.info/lastchanged").InnerText = DateTime.Now.Ticks.ToString();

            return XDocument.Parse(lDefaultXml.OuterXml);
        }

        /// <summary>
        /// Returns false when any of version, create, lastupdate, lastchanged or the content
        /// element is missing. A wrong root name throws NotSupportedException and an unreadable
        /// document throws XmlException; both are caught by the filter and also give false, so
        /// GetXDocument falls back to default content. Only IOException and
        /// UnauthorizedAccessException reach the caller. The root name check ignores case while the
        /// child checks do not.
        /// </summary>
        private bool VerifyDefaultContent()
        {
            try
            {
                XDocument lContent = XDocument.Load(Database.FullName);
                if(lContent.Root == null || !string.Equals(lContent.Root.Name.LocalName, "database", StringComparison.CurrentCultureIgnoreCase))
                { throw new NotSupportedException("This database hasn't the correkt format!"); }

                if(lContent.Root.Element("database.info") == null) { return false; }

                if(lContent.Root.Element("database.info").Element("version") == null) { return false; }

                if(lContent.Root.Element("database.info").Element("create") == null) { return false; }

                if(lContent.Root.Element("database.info").Element("lastupdate") == null) { return false; }

                if(lContent.Root.Element("database.info").Element("lastchanged") == null) { return false; }

                if(lContent.Root.Element(Provider.CONTENT_PATH) == null) { return false; }

                return true;
            }
            catch(Exception e) when (!(e is IOException || e is UnauthorizedAccessException))
            { return false; }
        }

        /// <summary>
        /// Takes the first segment, steps to the first direct child of that name and recurses on
        /// the rest; "database.content/account/items" moves to database.content, then account, then
        /// items. A missing segment anywhere gives null. A trailing slash is removed first.
        /// </summary>
        private XElement GetxElement(XElement xElement, string xPath)
        {
            try
            {
                if(xPath.EndsWith("/")) { xPath = xPath.TrimEnd('/'); }

                List <string> lResult;
                if(xPath.Split('/').Count() > 0) { lResult = xPath.Split('/').ToList(); }
                else
                {
                    lResult = new List <string>();
                    lResult.Add(xPath);
                }

                foreach(string i in lResult)
                {
                    if(xElement == null) { return null; }

                    // Existence is tested against all descendants but the step takes only a direct
                    // child; when the name occurs only deeper, Element returns null and the next
                    // level returns null.
                    if(xElement.Descendants(i).Count() > 0)
                    {
                        xElement = xElement.Element(i);

                        // Only the first path segment is handled here; the call recurses on the
                        // rest and returns, so the foreach never reaches a second item. The rest
                        // path is built by cutting off the leading segment.
                        if(xPath.IndexOf('/') >= 0)
                        {
                            xElement = this.GetxElement(xElement, xPath.Substring(i.Length + 1));
                        }
                    }
                    else
                    { return null; }

                    return xElement;
                }

                return xElement;
            }
            catch(Exception e)
            { throw new Exception("An error occurred in function [GetxElement].", e); }
        }

        /// <summary>
        /// Walks the path the same way as GetxElement and returns the children of the element at
        /// its last segment, or an empty list when any segment is missing.
        /// </summary>
        private List <XElement> GetxElements(XElement xElement, string xPath)
        {
            try
            {
                if(xPath.EndsWith("/")) { xPath = xPath.TrimEnd('/'); }

                List <XElement> ReturnList = new List <XElement>();

                String lFirstNode = xPath.Split('/').First();
                if(xElement == null) { return ReturnList; }

                if(xElement.Descendants(lFirstNode).Count() > 0)
                {
                    xElement = xElement.Element(lFirstNode);

                    if(xPath.IndexOf('/') >= 0)
                    {
                        ReturnList.AddRange(this.GetxElements(xElement, xPath.Substring(lFirstNode.Length + 1)));

                        return ReturnList;
                    }
                    else
                    { return xElement.Elements().ToList(); }
                }

                return ReturnList;
            }
            catch(Exception e)
            { throw new Exception("An error occurred in function [GetxElement].", e); }
        }

        /// <summary>
        /// Walks the path segment by segment, adding missing elements when CreateNonExistingNodes
        /// is set; on a fresh default document, "database.content/account/items" adds account and
        /// then items. A leading slash, a double slash or a trailing slash yields an empty segment,
        /// which throws here rather than returning false.
        /// </summary>
        private bool VerifyxElement(XElement xElement, string xPath, bool CreateNonExistingNodes = false)
        {
            string lFirstNode = xPath.Split('/').FirstOrDefault();
            if(string.IsNullOrEmpty(lFirstNode)) { throw new Exception($"Parsing xPath returned an empty string! xPath => {xPath}"); }
            if(xElement == null) { return false; }
            if(xElement.Element(lFirstNode) == null)
            {
                if(CreateNonExistingNodes) { xElement.Add(new XElement(lFirstNode)); }
                else
                { return false; }
            }

            // Recursion stops when no further segment follows the current one.
            return (xPath.IndexOf('/') < 0) ? true : this.VerifyxElement(xElement.Element(lFirstNode), xPath.Substring(lFirstNode.Length + 1), CreateNonExistingNodes);
        }

        /// <summary>
        /// For each public property, a lower-cased child element is added if no descendant of that
        /// name exists, and its text is then set; a property named Amount is stored in
        /// &lt;amount&gt;. Existing children are overwritten rather than duplicated.
        /// </summary>
        private XElement UpdateXElementValues(XElement xElement, object Values, bool RemoveMissingProperties = false)
        {
            foreach(PropertyInfo lProperty in Values.GetType().GetProperties())
            {
                if(xElement.Descendants(lProperty.Name.ToLower()).Count() <= 0) { xElement.Add(new XElement(lProperty.Name.ToLower())); }

                // A null property value is stored as an empty string. Values are stored with ToString, so their
                // format depends on the type and the culture.
                xElement.Element(lProperty.Name.ToLower()).Value = Convert.ToString(lProperty.GetValue(Values, null));
            }

            // Drops children whose lower-cased name matches no property, so a stored <note>
            // disappears when Value has only Amount and Date. Removals are collected first and
            // applied after the scan.
            if(RemoveMissingProperties)
            {
                List <XElement> RemoveXElements  = new List <XElement>();
                List <string>   tKnownProperties = new List <string>();
                Values.GetType().GetProperties().ToList().ForEach(lProperty =>
                {
                    tKnownProperties.Add(lProperty.Name.ToLower());
                });

                foreach(var lElement in xElement.Elements())
                {
                    if(!tKnownProperties.Contains(lElement.Name.LocalName.ToLower())) { RemoveXElements.Add(lElement); }
                }

                RemoveXElements.ForEach(lxElement =>
                {
                    lxElement.Remove();
                });
            }

            return xElement;
        }

        private bool UpdateDatabaseCache(XDocument xDocument)
        {
            // Sets the cache on the first write. The timer saves a copy taken here, so later
            // edits to the cached document do not touch the document being saved.
            if(XmlCache == null) { XmlCache = xDocument; }

            // Stopping and then restarting the timer resets its 500 ms countdown, so the save
            // happens 500 ms after the most recent update.
            lock(this._XmlCacheLock)
            {
                this.WriteXmlToFileTimer.Stop();

                XmlCache = xDocument;
                // The document must contain database.info/lastchanged, which the default content
                // provides; otherwise this line throws. The method itself always returns true, so
                // failures surface only as exceptions.
                XmlCache.Root.Element("database.info").Element("lastchanged").Value = DateTime.Now.Ticks.ToString();
                this._XmlSaveSnapshot = new XDocument(XmlCache);

                if(!this.WriteXmlToFileTimer.Enabled) { this.WriteXmlToFileTimer.Start(); }
            }

            return true;
        }

        // Thread save Write XML to file
        private void WriteXmlToFile()
        {
            // A second caller, such as a persistent Insert during a timer save, returns here
            // without saving its own change.
            if(this._XmlWriterBusy) { return; }

            // The timer is stopped so it cannot fire during the save; the catch restarts it, so a
            // failed save is tried again one interval later before the exception is rethrown.
            this.WriteXmlToFileTimer.Stop();
            Int32 lAttemptCounter = 0;

            try
            {
                this._XmlWriterBusy = true;
                // Up to three attempts to get a stream, 300 ms apart; after the third null stream
                // the loop throws. Each attempt may itself wait up to 20 seconds inside
                // GetDatabaseStream.
                while(lAttemptCounter < 3)
                {
                    FileStream lFileStream = this.GetDatabaseStream();

                    if(lFileStream != null)
                    {
                        lock(this._XmlCacheLock)
                        {
                            this._XmlSaveSnapshot.Save(lFileStream);
                            lFileStream.Dispose();
                            // Recording the write time of the file just saved keeps the next
                            // GetXDocument from reloading it as an external change.
                            this.LastXmlWriteTimeStamp = Database.LastWriteTime;
                        }

                        return;
                    }
                    else
                    {
                        Thread.Sleep(300);
                        if(++lAttemptCounter >= 3) { throw new Exception("Could Not get database stream!"); }
                    }
                }
            }
            catch(Exception e)
            {
                this.WriteXmlToFileTimer.Start();
                throw new Exception("Error while saving database.", e);
            }
            finally
            {
                // Runs on every exit; RemoveFileLock deletes the lock only when it holds this
                // instance's id or is over one minute old, so another instance's fresh lock
                // survives.
                this.RemoveFileLock();
                this._XmlWriterBusy = false;
            }
        }

        /// <summary>
        /// Returns null at once if another instance holds a fresh lock. Otherwise, for up to 20
        /// seconds, it sets the lock and opens the file for writing with read sharing, truncating
        /// an existing file or creating a new one, sleeping 0 to 9 ms after each failure. With
        /// retryIfLocked false the loop never runs and null is returned.
        /// </summary>
        private FileStream GetDatabaseStream(Boolean retryIfLocked = true)
        {
            DateTime lTimeOfTimeOut = DateTime.Now.AddSeconds(20);

            FileStream lMyStream = null;
            if(this.FileLockExists()) { return null; }

            while(lMyStream == null && DateTime.Now < lTimeOfTimeOut && retryIfLocked)
            {
                try
                {
                    if(!this.SetFileLock()) { throw new Exception("Create file lock was Not possible!"); }

                    lMyStream = Database.Open((Database.Exists) ? FileMode.Truncate : FileMode.CreateNew, FileAccess.Write, FileShare.Read);
                    if(lMyStream == null) { throw new NullReferenceException("Stream could Not be loaded."); }
                }
                catch(Exception e)
                { Thread.Sleep(new Random().Next(10)); }
            }

            return lMyStream;
        }

        /// <summary>
        /// A missing lock file, or one whose creation time is more than one minute old, counts as
        /// no lock, so a lock left behind by a stopped process stops blocking after a minute.
        /// Errors while reading also give false.
        /// </summary>
        private bool FileLockExists()
        {
            FileInfo lLockFile = new FileInfo(this.GetFileLockPath());
            if(!lLockFile.Exists) { return false; }

            try
            {
                if((DateTime.Now - lLockFile.CreationTime).TotalMinutes > 1) { return false; }

                FileStream lLockAquireStream = new FileStream(lLockFile.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                var        lReader           = new StreamReader(lLockAquireStream);
                var        lContent          = lReader.ReadLine();

                lReader.Dispose();
                lLockAquireStream.Dispose();

                // An empty lock file, or one holding another instance's id, is reported as
                // existing. Only this instance's own id is reported as not existing.
                return string.IsNullOrEmpty(lContent) || !lContent.Equals(this.InstanceId);
            }
            catch(Exception e)
            { return false; }
        }

        /// <summary>
        /// An existing lock file is accepted without reading its owner; GetDatabaseStream has
        /// already ruled out a fresh foreign lock. Otherwise up to ten tries, 10 ms apart, create
        /// an empty file and then append this instance's id as one line.
        /// </summary>
        private bool SetFileLock()
        {
            FileInfo lLockFile = new FileInfo(this.GetFileLockPath());
            if(lLockFile.Exists) { return true; }

            for(int i = 0; i < 10; i++)
            {
                try
                {
                    FileStream lLockAquireStream = File.Create(lLockFile.FullName);
                    lLockAquireStream.Flush();
                    lLockAquireStream.Close();

                    using(StreamWriter sw = File.AppendText(lLockFile.FullName))
                    { sw.WriteLine(this.InstanceId); }

                    return File.Exists(lLockFile.FullName);
                }
                catch(Exception e)
                {
                    Thread.Sleep(10);
                    continue;
                }
            }

            return false;
        }

        /// <summary>
        /// Deletes the lock when it holds this instance's id or was created over one minute ago,
        /// and returns true only if the file is gone afterwards. A missing file makes the open
        /// throw, which returns false.
        /// </summary>
        private bool RemoveFileLock()
        {
            FileInfo lLockFile = new FileInfo(this.GetFileLockPath());

            try
            {
                Boolean lDelete = false;
                lDelete = (DateTime.Now - lLockFile.CreationTime).TotalMinutes > 1;

                FileStream lLockAquireStream = new FileStream(lLockFile.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                var        lReader           = new StreamReader(lLockAquireStream);
                var        lContent          = lReader.ReadLine();

                lReader.Close();
                lLockAquireStream.Dispose();

                if(lContent.Equals(this.InstanceId)) { lDelete = true; }
                if(lDelete) { lLockFile.Delete(); }

                return !File.Exists(lLockFile.FullName);
            }
            catch(Exception e)
            { return false; }
        }

        /// <summary>
        /// The lock sits next to the database with ".lck" appended, for example xDbProvider.db.lck.
        /// </summary>
        private string GetFileLockPath() { return this.Database.FullName + ".lck"; }

        /// <summary>
        /// Reloads when there is no cache, no file, no recorded write time, the file was written
        /// after the last load or save, or IgnoreCache is set. A reload replaces XmlCache,
        /// including edits not yet saved, but leaves the save snapshot untouched, so a pending
        /// timer save still writes the snapshot.
        /// </summary>
        private XDocument GetXDocument(Boolean IgnoreCache = false)
        {
            try
            {
                if(XmlCache == null || Database == null
                   || !Database.Exists || !this.LastXmlWriteTimeStamp.HasValue
                   || Database.LastWriteTime > this.LastXmlWriteTimeStamp.Value || IgnoreCache)
                {
                    // A missing or malformed file is replaced by default content in memory only
                    // (or by the changes not yet written). It reaches disk on the next write.
                    if(!this.VerifyDatabase()) { XmlCache = XmlCache ?? this.GetDefaultDatabaseContent(); }
                    else
                    {
                        // The timestamp is taken before loading, so a later external write leaves
                        // the file newer and triggers another reload.
                        this.LastXmlWriteTimeStamp = Database.LastWriteTime;
                        XmlCache                   = XDocument.Load(Database.FullName);
                    }
                }

                return XmlCache;
            }
            catch(Exception e)
            { throw new Exception("Could not get database content from file or cache!" + e.Message); }
        }

        /// <summary>
        /// Verifies the database. Checks if database exists.
        /// </summary>
        /// <returns></returns>
        /// <exception cref="System.NullReferenceException">An error occurred while checking the database file. Function [VerifyDatabase].</exception>
        private bool VerifyDatabase()
        {
            // Creates the database directory if it is missing, so even a read has this side
            // effect. Returns true only when the file exists and passes the content checks. Any
            // error, including a null Database, is rethrown as a NullReferenceException wrapping
            // the cause.
            try
            {
                #region Verify database file and database directory

                if(Database == null) { throw new NullReferenceException("No database was set!"); }
                if(!Directory.Exists(Database.Directory.FullName)) { Directory.CreateDirectory(Database.Directory.FullName); }

                #endregion Verify database file and database directory

                return File.Exists(Database.FullName) && VerifyDefaultContent();
            }
            catch(Exception e)
            { throw new NullReferenceException("An error occurred while checking the database file. Function [VerifyDatabase].", e); }
        }

        #region IDisposable Support

        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// Waits in 500 ms steps, for at most 10 seconds, while a save is running and the timer is
        /// enabled. If the timer is still enabled afterwards, a change is waiting, so it is saved
        /// here on the calling thread. disposedValue is set even when disposing is false.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if(!disposedValue)
            {
                if(disposing)
                {
                    DateTime lTimeOut = DateTime.Now.AddSeconds(10);
                    while(this._XmlWriterBusy && WriteXmlToFileTimer.Enabled && lTimeOut > DateTime.Now)
                    {
                        Thread.Sleep(500);
                    }
                    if(WriteXmlToFileTimer.Enabled) WriteXmlToFile();
                }
            }

            disposedValue = true;
        }

        /// <summary>
        /// There is no finalizer, so a pending change is written out only when this is called
        /// explicitly.
        /// </summary>
        public void Dispose() { this.Dispose(true); }

        #endregion IDisposable Support

        #endregion Methods
    }
}
