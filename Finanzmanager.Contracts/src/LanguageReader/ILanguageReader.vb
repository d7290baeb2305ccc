' Contract for reading translations from an XML source: both overloads return nested string
' dictionaries, one for a named language, alongside the contained languages, a default language
' and a settable source file.
Option Strict On
Option Explicit On

Namespace Finanzmanager.Contracts.LanguageReader
    Public interface ILanguageReader
        Function GetTranslatedDictionaryFromXML(language As string) As Dictionary(Of String, Dictionary(Of String, string))
        Function GetTranslatedDictionaryFromXML() As Dictionary(Of String, Dictionary(Of String, string))

        Function GetContainingLanguages() As List(Of String)

        Event ReadCompleted()

        ReadOnly Property DefaultLanguage As String
        Property SourceFile As String
    End Interface
End Namespace
