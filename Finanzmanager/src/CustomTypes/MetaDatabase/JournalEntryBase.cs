/*
 * Holds the fields shared by all journal records, filled at construction from a dynamically bound
 * source object.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Timers;
using System.Runtime.CompilerServices;
using System.Data.SqlClient;

namespace Finanzmanager.CustomTypes.MetaDatabase
{
    public class JournalEntryBase
    {
        public int Id { get; set; }

        public long LastChanged { get; set; }

        public string Action { get; set; } = string.Empty;

        /// <summary>
        /// Members are looked up at run time, so a source lacking id, action or lastChanged fails
        /// here rather than at compile time.
        /// </summary>
        public JournalEntryBase(dynamic o)
        {
            Id = Convert.ToInt32(o.id);
            Action = Convert.ToString(o.action);
            LastChanged = Convert.ToInt64(o.lastChanged);
        }
    }
}
