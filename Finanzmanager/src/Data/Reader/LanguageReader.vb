Imports Contracts.LanguageReader

Namespace Finanzmanager.Data.Reader
    ''' <summary>
    ''' The language file reader of the older generation (Contracts's ILanguageReader): the program's XML
    ''' language reader (Finanzmanager.Xml) under this interface.
    ''' </summary>
    Public Class LanguageReader
        Implements ILanguageReader

        ''' <summary>
        ''' Every member forwards to this one instance, so all calls share its SourceFile and
        ''' whatever it has loaded.
        ''' </summary>
        Private ReadOnly Reader As New Global.Finanzmanager.Xml.XmlLanguageReader()

        Public Event ReadCompleted As ILanguageReader.ReadCompletedEventHandler Implements ILanguageReader.ReadCompleted

        Public Sub New()
            ' The inner reader's sender and event arguments are dropped, because subscribers of
            ' ReadCompleted receive no arguments.
            AddHandler Reader.ReadCompleted, Sub(sender, e) RaiseEvent ReadCompleted()
        End Sub

        Public ReadOnly Property DefaultLanguage As String Implements ILanguageReader.DefaultLanguage
            Get
                Return Reader.DefaultLanguage
            End Get
        End Property

        Public Property SourceFile As String Implements ILanguageReader.SourceFile
            Get
                Return Reader.SourceFile
            End Get
            Set(value As String)
                ' The value is written straight through to the inner reader; nothing is cached in
                ' this class.
                Reader.SourceFile = value
            End Set
        End Property

        Public Function GetTranslatedDictionaryFromXML(language As String) As Dictionary(Of String, Dictionary(Of String, String)) Implements ILanguageReader.GetTranslatedDictionaryFromXML
            ' The language is passed on unchanged, so an unknown or empty language is handled by
            ' XmlLanguageReader.
            Return Reader.GetTranslatedDictionaryFromXML(language)
        End Function

        Public Function GetTranslatedDictionaryFromXML() As Dictionary(Of String, Dictionary(Of String, String)) Implements ILanguageReader.GetTranslatedDictionaryFromXML
            ' Without a language, the inner reader decides which language it reads.
            Return Reader.GetTranslatedDictionaryFromXML()
        End Function
    End Class
End Namespace
