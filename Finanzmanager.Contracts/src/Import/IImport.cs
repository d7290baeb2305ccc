using Finanzmanager.Model;
using System.Collections.Generic;

namespace Finanzmanager.Contracts.Import
{
    /// <summary>
    /// Importschnittstelle
    /// </summary>
    public interface IImport
    {
        /// <summary>
        /// Liest MT940-Dateien ein
        /// </summary>
        /// <param name="File">Auszugsdatei</param>
        /// <returns>Liste von Buchungen</returns>
        List<ImportBooking> ReadMT940(string File);
        /// <summary>
        /// Liest CSV-Dateien ein
        /// </summary>
        /// <param name="File">Auszugsdatei</param>
        /// <param name="HasValidLicense">Lizenz gültig oder nicht</param>
        /// <returns>Liste von Buchungen</returns>
        List<ImportBooking> ReadCSV(string File, bool HasValidLicense);
    }
}
