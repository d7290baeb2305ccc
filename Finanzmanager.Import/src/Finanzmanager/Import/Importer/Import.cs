using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using Finanzmanager.Contracts.Import;
using Finanzmanager.Model;

namespace Finanzmanager.Import.Importer
{
    /// <summary>
    /// Importschnittstelle: CSV-Dateien über das CSV-Importfenster, MT940- und PList-Dateien über die Importer
    /// </summary>
    public class Import : IImport
    {
        /// <summary>
        /// Shows the CSV import window; null when it is closed without OK.
        /// </summary>
        public List<ImportBooking> ReadCSV (string File, bool HasValidLicense)
        {
            var lWindow = new CSV.View.MainWindow (File, !CultureInfo.CurrentUICulture.IetfLanguageTag.StartsWith ("de"), HasValidLicense);
            lWindow.ShowDialog ();
            return lWindow.ImportedValues;
        }

        /// <summary>
        /// Reads an MT940 statement, or a property list (*.plist); null when the importer reports
        /// a failure. Rows the importer marks as faulty are not selected for import.
        /// </summary>
        public List<ImportBooking> ReadMT940 (string File)
        {
            var lValues = new DataTable ();
            lValues.Columns.Add ("ID", typeof (int));
            lValues.Columns.Add ("Verwendungszweck", typeof (string));
            lValues.Columns.Add ("Datum", typeof (DateTime));
            lValues.Columns.Add ("Art", typeof (string));
            lValues.Columns.Add ("Betrag", typeof (decimal));
            lValues.Columns.Add ("Notiz", typeof (string));
            lValues.Columns.Add ("Status", typeof (string));

            var lIsRead = string.Equals (Path.GetExtension (File), ".plist", StringComparison.OrdinalIgnoreCase)
                ? new PList ().ParseFile (File, ref lValues)
                : new MT940 ().ParseFile (File, ref lValues);
            if (!lIsRead) return null;

            var lBookings = new List<ImportBooking> ();
            foreach (DataRow lRow in lValues.Rows)
            {
                var lBooking = new ImportBooking ()
                {
                    Date = lRow["Datum"] as DateTime? ?? DateTime.MinValue,
                    Kind = lRow["Art"] as string ?? string.Empty,
                    Amount = lRow["Betrag"] as decimal? ?? 0,
                    Purpose = lRow["Verwendungszweck"] as string,
                    Notice = lRow["Notiz"] as string,
                    ImportMe = (lRow["Status"] as string) != "Fehler"
                };
                var lCategory = lValues.Columns.Contains ("Kategorie") ? lRow["Kategorie"] as string : null;
                if (!string.IsNullOrEmpty (lCategory))
                    lBooking.Category = new Category () { Name = lCategory };
                lBookings.Add (lBooking);
            }
            return lBookings;
        }
    }
}
