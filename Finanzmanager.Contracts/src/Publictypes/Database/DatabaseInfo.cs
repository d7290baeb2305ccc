using System;

namespace Finanzmanager.Contracts.Publictypes.Database
{
    /// <summary>
    /// Infos für die Datenbank (ehemals V_01)
    /// </summary>
    public class DatabaseInfo
    {
        /// <summary>
        /// Datenbankversion | Gespeichert in Tabelle DB_Info - ehemals OLD_DB_VERSION - default = new Version(0, 0, 0, 0)
        /// </summary>
        public System.Version Version { get; set; } = new System.Version(0, 0, 0, 0);
        /// <summary>
        /// Umbuchungsdatum | Gesptechert in Tabelle DB_Info - default = DateTime.Parse(1.1.1900)
        /// </summary>
        public DateTime ReverseBookDate { get; set; } = DateTime.Parse("1.1.1900");
        /// <summary>
        /// Masterpasswort für die AES-Verschlüsselung (nur Kontoname) | Gespeichert in Tabelle DB_Info - default = string.Empty
        /// </summary>
        public string MasterPW_Accounts { get; set; } = string.Empty;
        /// <summary>
        /// Datenbank erstellt am (Datum) - default = new DateTime(1, 1, 1)
        /// </summary>
        public DateTime CreatedOn { get; set; } = new DateTime(1, 1, 1);
        /// <summary>
        /// Letzte Strukturveränderung am (Datum) - default = new DateTime(1, 1, 1)
        /// </summary>
        public DateTime LastStructureUpdate { get; set; } = new DateTime(1, 1, 1);
    }
}
