using System.ComponentModel;

namespace Finanzmanager.Enums
{
    /// <summary>
    ///     Ergebnis eines Fensters
    /// </summary>
    public enum WindowResults : byte
    {
        /// <summary>
        ///     Ok
        /// </summary>
        [Description("OK")]
        Ok,
        /// <summary>
        ///     Ja
        /// </summary>
        [Description("Ja")]
        Yes,
        /// <summary>
        ///     Cancel
        /// </summary>
        [Description("Abbrechen")]
        Cancel,
        /// <summary>
        ///     Abbrechen
        /// </summary>
        [Description("Beenden")]
        Abort,
        /// <summary>
        ///     Programm schließe
        /// </summary>
        [Description("Schließen")]
        Close,
        /// <summary>
        ///     Nix
        /// </summary>
        [Description("-")]
        Undefined,
        /// <summary>
        /// Members count up from Ok = 0 in declaration order, so DeleteOnly is 6 and
        /// default(WindowResults) is Ok, not Undefined. Inserting a member above this point shifts
        /// every later byte value.
        /// </summary>
        [Description("DeleteOnly")]
        DeleteOnly,
        /// <summary>
        ///     Löschen und Neu
        /// </summary>
        [Description("Löschen & Neu")]
        DeleteAdd,
        /// <summary>
        ///     Öffnen
        /// </summary>
        [Description("Öffnen")]
        Open,
        /// <summary>
        ///     Neu
        /// </summary>
        [Description("Neu")]
        New,
        /// <summary>
        ///     Speichern
        /// </summary>
        [Description("Speichern")]
        Save,
        /// <summary>
        ///     Anwenden
        /// </summary>
        [Description("Anwenden")]
        Apply,
        /// <summary>
        ///     Fehler
        /// </summary>
        [Description("Fehler")]
        Error,
        /// <summary>
        ///     Backup wiederherstellen
        /// </summary>
        [Description("Wiederherstellen")]
        RestoreBackup,
    };

    /// <summary>
    ///     Wie die Wiederholung geändert werden soll
    /// </summary>
    public enum IntervallChangeRange
    {
        /// <summary>
        ///     Nur Von heute im die Vergangenheit ändern
        /// </summary>
        [Description("Nur von heute in die Vergangenheit ändern")]
        TodayToPast,
        /// <summary>
        ///     Nur heute
        /// </summary>
        [Description("Nur heute")]
        Today,
        /// <summary>
        ///     Nur heute in die zukunft
        /// </summary>
        [Description("Nur von heute in die Zukunft ändern")]
        TodayForFuture,
        /// <summary>
        ///     Für alles Änders
        /// </summary>
        [Description("Für Alle änders")]
        ForAll,
        /// <summary>
        ///     Änderungen werden nur gespeichert
        /// </summary>
        [Description("Änderungen nur speichern")]
        OnlySave,
        /// <summary>
        ///     Änderungen ab einem bestimmen Zeitpunkt
        /// </summary>
        [Description("Änderung ab einem bestimmen Zeitpunkt")]
        CustomDate,
    }
}
