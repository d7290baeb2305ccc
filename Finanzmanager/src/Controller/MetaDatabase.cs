using Finanzmanager.CustomTypes.MetaDatabase;
using Finanzmanager.Utilities.XDB;
using Finanzmanager.Utilities.XDB.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using static Finanzmanager.Utilities.XDB.Provider;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// Represents the meta database.
    /// </summary>
    public class MetaDatabase : IDisposable
    {
        private const string JournalBookingsLastEdited = "dataaccess.booking/journal/last.edited";
        private const string JournalBookings = "dataaccess.booking/journal/bookings";
        private const string HighlightedBookings = "bookings/view/highlighted.bookings";
        private const string VirtualFolderMappings = "virtual.folders/mappings";
        private const string JournalTags = "dataaccess.booking/journal/tags";
        private bool disposedValue = false;

        #region Constructor
        /// <summary>
        /// Creates a new <see cref="MetaDatabase"/> object.
        /// </summary>
        public MetaDatabase()
        {
            // The provider is opened once per instance, on a file under the user's AppData folder,
            // and is released only through Dispose.
            Provider = new Provider(DatabaseFileName);
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets the database file name.
        /// </summary>
        private string DatabaseFileName => System.IO.Path.Combine(Environment.GetEnvironmentVariable("AppData"), "SybeTro\\meta.db");
        /// <summary>
        /// Gets the database provider.
        /// </summary>
        private Provider Provider { get; }
        #endregion

        #region Methods
        /// <summary>
        /// Updates the highlighted bookings.
        /// </summary>
        /// <param name="Ids">The highlighted bookings.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        public bool UpdateHighlightedBookings(List<int> Ids)
        {
            // Ids are stored as one comma-joined string, for example [3, 7] becomes "3,7". An
            // empty list stores "", which reads back as an empty list.
            return Provider.Insert(key: HighlightedBookings, value: string.Join(",", Ids));
        }
        /// <summary>
        /// Gets the highlighted bookings.
        /// </summary>
        /// <returns>The highlighted bookings</returns>
        public List<int> GetHighlightedBookings()
        {
            try
            {
                List<int> result = new List<int>();
                // Convert.ToString turns a null value into an empty string, so a missing key ends
                // in the empty-list return below.
                string values = Convert.ToString(Provider.ReadValue<string>(HighlightedBookings));
                if (string.IsNullOrEmpty(values) || string.IsNullOrWhiteSpace(values))
                    return result;
                string[] splitted = values.Split(',');
                foreach (string value in splitted)
                {
                    try
                    {
                        // Each piece is parsed separately, so one bad piece is dropped without
                        // losing the others. For example, "3,x,7" yields [3, 7].
                        result.Add(int.Parse(value));
                    }
                    catch (Exception) { }
                }
                return result;
            }
            catch (Exception)
            {
                // Any failure while reading the store yields an empty list instead of an
                // exception.
                return new List<int>();
            }
        }

        /// <summary>
        /// Updates the journal entries.
        /// </summary>
        /// <param name="meta">The meta information.</param>
        /// <param name="type">The journal type.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        public bool UpdateJournal(Dictionary<string, string> meta, string type)
        {
            // Unknown journal types return false here, while CleanupJournal throws for them.
            switch (type)
            {
                case "booking": return UpdateBookingJournal(meta);
                case "tag": return UpdateTagJournal(meta);
                default: return false;
            }
        }
        /// <summary>
        /// Cleans the journal.
        /// </summary>
        /// <param name="type">The journal type.</param>
        /// <param name="from">Selects only entries after the given timestamp.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        public bool CleanupJournal(string type, DateTime from = default)
        {
            switch (type)
            {
                // Booking journals cannot be cleaned here; this case always throws.
                case "booking": throw new NotSupportedException("Type 'booking' not supported!");
                case "tag":
                    // An empty tag journal counts as a successful cleanup without calling Delete.
                    if (GetTagJournal().Count > 0)
                    {
                        // With no timestamp, every entry with a positive id is deleted. Otherwise,
                        // only entries with lastchanged at or after the given ticks are deleted;
                        // the bound is inclusive, so an entry stamped exactly at from is also
                        // removed.
                        return Provider.Delete(
                            where: new Where((from == default) ? $"[id] > 0" : $"[lastchanged] >= {from.Ticks}"),
                            tableName: JournalTags, dataType: type);
                    }
                    else return true;
                default:
                    throw new NotSupportedException($"Unsupported type -> {type}!");
            }
        }
        /// <summary>
        /// Gets the booking journal.
        /// </summary>
        /// <returns>The booking journal.</returns>
        public List<BookingJournalEntry> GetBookingJournal(DateTime lastChanged = default)
        {
            List<BookingJournalEntry> result = new List<BookingJournalEntry>();
            // The default timestamp reads the whole table without a type filter. Any other value
            // returns entries changed at or after it.
            if (lastChanged != default)
            {
                List<object> journal = Provider.ReadValues(where: new Where($"[lastchanged] >= {lastChanged.Ticks}"),
                    tableName: JournalBookings, dataType: "booking");
                foreach (dynamic entry in journal)
                    result.Add(new BookingJournalEntry(entry));
            }
            else
            {
                List<object> journal = Provider.ReadValues(tableName: JournalBookings);
                foreach (dynamic entry in journal)
                    result.Add(new BookingJournalEntry(entry));
            }
            return result;
        }
        /// <summary>
        /// Updates the booking journal.
        /// </summary>
        /// <param name="meta">The meta information.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        private bool UpdateBookingJournal(Dictionary<string, string> meta)
        {
            try
            {
                List<dynamic> journal = Provider.ReadValues(tableName: JournalBookings);
                // An entry counts as existing only if it has an "id" key whose stored value, read
                // as a long, equals the parsed id. A missing "id" key in meta, or a non-numeric
                // id, throws and propagates to the caller.
                if (journal.Find(lObject => (lObject.ContainsKey("id") && (Convert.ToInt64(lObject.id) == int.Parse(meta["id"])))) == null)
                {
                    // A new entry is appended and persisted. Its lastchanged value is in
                    // local-time ticks, so the timestamp filters compare against that same scale.
                    return Provider.Insert(key: JournalBookings, dataType: "booking",
                        meta: new { id = int.Parse(meta["id"]), action = meta["action"], lastchanged = DateTime.Now.Ticks },
                        writeAction: EWriteAction.APPEND, persistent: true);
                }
                else
                {
                    // Returns true only if the update changed at least one row. The same id always
                    // updates in place rather than appending a second entry.
                    return Provider.Update(where: new Where($"[id] = {int.Parse(meta["id"])}"), tableName: JournalBookings,
                        dataType: "booking", meta: new { id = int.Parse(meta["id"]), action = meta["action"], lastchanged = DateTime.Now.Ticks }) > 0;
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// Updates the tag journal.
        /// </summary>
        /// <param name="meta">The meta information.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        private bool UpdateTagJournal(Dictionary<string, string> meta)
        {
            try
            {
                dynamic entry = Provider.ReadValues(tableName: JournalTags).Find(lObject => (lObject.ContainsKey("id") && (Convert.ToInt64(lObject.id) == int.Parse(meta["id"]))));
                if (entry == null)
                {
                    // If "previous" is absent or blank, the current name is used, so a first entry
                    // records the name itself as its previous name.
                    string previous = (meta.ContainsKey("previous") && !string.IsNullOrWhiteSpace(meta["previous"])) ? meta["previous"] : meta["name"];
                    return Provider.Insert(key: JournalTags, dataType: "tag",
                        meta: new { id = int.Parse(meta["id"]), name = meta["name"], previousName = previous, action = meta["action"], lastchanged = DateTime.Now.Ticks },
                        writeAction: EWriteAction.APPEND, persistent: true);
                }
                else
                {
                    // On update, previousName is copied from the stored entry instead of from
                    // meta, so the name recorded on first insert stays fixed across later renames.
                    return Provider.Update(where: new Where($"[id] = {int.Parse(meta["id"])}"), tableName: JournalTags, dataType: "tag",
                        meta: new { id = int.Parse(meta["id"]), name = meta["name"], previousName = entry.previousName, action = meta["action"], lastchanged = DateTime.Now.Ticks }) > 0;
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Gets the tag journal.
        /// </summary>
        /// <returns>The tag journal.</returns>
        public List<TagJournalEntry> GetTagJournal(DateTime lastChanged = default)
        {
            List<TagJournalEntry> result = new List<TagJournalEntry>();
            // As with the booking journal, the default timestamp means all tag entries, with no
            // type filter.
            if (lastChanged != default)
            {
                List<object> journal = Provider.ReadValues(where: new Where($"[lastchanged] >= {lastChanged.Ticks}"), tableName: JournalTags, dataType: "tag");
                foreach (dynamic entry in journal)
                    result.Add(new TagJournalEntry(entry));
            }
            else
            {
                List<object> journal = Provider.ReadValues(tableName: JournalTags);
                foreach (dynamic entry in journal)
                    result.Add(new TagJournalEntry(entry));
            }
            return result;
        }

        /// <summary>
        /// Updates the path for a virtual folder.
        /// </summary>
        /// <param name="Id">The id of the virtual folder.</param>
        /// <param name="Path">The path.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        public bool UpdateLocalVirtualFolderMapping(int Id, string Path)
        {
            try
            {
                List<dynamic> journal = Provider.ReadValues(tableName: VirtualFolderMappings);
                // The stored id is compared as a long against the int id. This decides between
                // appending a new mapping and updating the existing one.
                if (journal.Find(lObject => (lObject.ContainsKey("id") && (Convert.ToInt64(lObject.id) == Id))) == null)
                {
                    return Provider.Insert(VirtualFolderMappings, "mapping", new
                    {
                        id = Id,
                        path = Path
                    }, writeAction: EWriteAction.APPEND, persistent: true);
                }
                else
                {
                    return Provider.Update(new Where($"[id] = {Id}"), VirtualFolderMappings, "mapping", new
                    {
                        id = Id,
                        path = Path
                    }) > 0;
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// Gets the local path for a virtual folder.
        /// </summary>
        /// <param name="Id">The id of the virtual folder.</param>
        /// <returns>The local path.</returns>
        public List<dynamic> GetLocalVirtualFolderMapping(int Id = -1)
        {
            try
            {
                // An Id of zero or below, including the default -1, returns every mapping with a
                // positive id.
                Where where = (Id > 0) ? new Where($"[id] = {Id}") : new Where("[id] > 0");
                return Provider.ReadValues(where, VirtualFolderMappings, dataType: "mapping");
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// Deletes the local virtual folder path mapping.
        /// </summary>
        /// <param name="Id">The id of the virtual folder.</param>
        /// <returns>A <see cref="bool"/> value indicating the success.</returns>
        public bool DeleteLocalVirtualFolderMapping(int Id)
        {
            try
            {
                // Deleting an id that has no mapping is passed straight to the provider, and its
                // result is returned unchanged.
                return Provider.Delete(new Where($"[id] = {Id}"), VirtualFolderMappings, "mapping");
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        #endregion

        #region Tear down
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                    Provider.Dispose();
            }
            // The flag is set even when disposing is false, so later calls never dispose the
            // provider.
            disposedValue = true;
        }

        /// <summary>
        /// Tears down the meta database.
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
        }
        #endregion
    }
}
