/*
 * Declares a reader that loads translations from XML into nested string dictionaries and raises
 * ReadCompleted. It exposes a read-only DefaultLanguage and a settable SourceFile. One overload
 * takes a language and the other takes none.
 */
using System.Collections.Generic;

namespace Contracts.LanguageReader {
    public interface ILanguageReader {
        string DefaultLanguage { get; }

        string SourceFile { get; set; }

        event ReadCompletedEventHandler ReadCompleted;

        Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML( string language );

        Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML();

        public delegate void ReadCompletedEventHandler();
    }
}
