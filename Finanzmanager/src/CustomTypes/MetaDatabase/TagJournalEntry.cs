/*
 * Adds a tag's current and previous name to the shared journal record, both read from the same
 * object the base constructor used.
 */
using System.Windows;
using System.Windows.Controls;
using System.Timers;
using System.Runtime.CompilerServices;
using System.Data.SqlClient;

namespace Finanzmanager.CustomTypes.MetaDatabase
{
    public class TagJournalEntry : JournalEntryBase
    {
        public string PreviousName { get; set; }

        public string Name { get; set; }

        public TagJournalEntry(object o) : base(o)
        {
            // Rebinding as dynamic lets name and previousName be read without a compile-time type.
            dynamic d = o;
            Name = d.name;
            PreviousName = d.previousName;
        }
    }
}
