' Loads a translation file into the language repository. After checking that the file exists, it
' resolves a repository and a language reader from the Unity container, points the reader at the
' file and replaces the repository's whole Container with the dictionary the reader returns. Any
' exception is shown in a message box and reported as False rather than rethrown.
Imports Microsoft.Practices.Unity
Imports Contracts.LanguageReader
Imports Contracts.Repository

Namespace Finanzmanager.Data.Reader
    Public Class ReadLanguageFile


#Region "Variablen"
        ''' <summary>
        ''' Typed as the concrete UnityContainer because the constructor casts the interface it
        ''' receives, so passing any other IUnityContainer implementation makes construction throw
        ''' an InvalidCastException.
        ''' </summary>
        Private Property Container As UnityContainer
        ''' <summary>
        ''' Declared WithEvents so that LoadCompleted is attached to ReadCompleted each time a newly
        ''' resolved reader is assigned here.
        ''' </summary>
        Private WithEvents Reader As ILanguageReader
#End Region

#Region "C'tor"

        Public Sub New(Container As IUnityContainer)
            Me.Container = CType(Container, UnityContainer)
        End Sub

#End Region

#Region "Methoden"
        Public Function LoadLanguage(Path As String, language As String) As Boolean
            Try
                If IO.File.Exists(Path) = False Then Return False

                Dim Repository As ILngRepository = Me.Container.Resolve(Of ILngRepository)()
                Me.Reader = Me.Container.Resolve(Of ILanguageReader)()

                language = Funktionen.Allgemeines.ConvertLanguage(language)

                Me.Reader.SourceFile = Path

                ' An empty converted language calls the reader's parameterless overload instead of
                ' asking for a specific language.
                If language = "" Then
                    Repository.Container = Reader.GetTranslatedDictionaryFromXML()
                Else
                    Repository.Container = Reader.GetTranslatedDictionaryFromXML(language)
                End If
                Return True

            Catch ex As Exception
                MsgBox("Error reading language file." & ex.Message, MsgBoxStyle.Critical)
                Return False
            End Try

        End Function

        Private Sub LoadCompleted() Handles Reader.ReadCompleted

        End Sub


#End Region

    End Class
End Namespace
