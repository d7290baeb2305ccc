/*
 * Wraps a booking journal record; the base constructor reads the given object's id, action and
 * lastChanged members.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Timers;
using System.Runtime.CompilerServices;
using System.Data.SqlClient;

namespace Finanzmanager.CustomTypes.MetaDatabase
{
    public class BookingJournalEntry : JournalEntryBase
    {
        public BookingJournalEntry(Object o) : base(o)
        {
            
        }
    }
}
