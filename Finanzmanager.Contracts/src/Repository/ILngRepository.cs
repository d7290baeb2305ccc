using System;
using System.Collections.Generic;

namespace Finanzmanager.Contracts.Repository
{
    /// <summary>
    /// Schnittstelle für das Sprachenrepository
    /// </summary>
    public interface ILngRepository
    {
        /// <summary>
        /// Wird aufgerufen wenn die Sprache durch den Benutzer geändert wurde
        /// </summary>
        event EventHandler LanguageChanged;
        /// <summary>
        /// Wörterbuchinformationen
        /// </summary>
        Dictionary<string, Dictionary<string, string>> Dictionary { get; set; }
        /// <summary>
        /// Fügt einen neuen Eintrag in das aktuelle Wörterbuch hinzu oder ändert den vorhanden Inhalt
        /// </summary>
        /// <param name="OwnerControl">Überkontrollname</param>
        /// <param name="ControlName">Kontrollname</param>
        /// <param name="Content">Inhalt</param>
        void SetValue(string OwnerControl, string ControlName, string Content);
        /// <summary>
        /// Liest Inhalt aus dem aktuellen Datenwörterbuch
        /// </summary>
        /// <param name="OwnerControl">Überkontrollname</param>
        /// <param name="ControlName">Kontrollname</param>
        /// <param name="DefaultContent">Standardinhalt</param>
        /// <returns>Inhalt aus Wörterbuch</returns>
        string GetValue(string OwnerControl, string ControlName, string DefaultContent);
    }
}
