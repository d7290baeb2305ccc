' Backs a dialog for editing a single record. The constructor starts a fresh record owned by the
' active user, with every input field visible. The properties map the dialog's radio buttons,
' category choice and focus flags onto that record. The radio-button and category getters also
' write back into the record, so reading them through bindings fills in Art and KategorieID. The
' OK command checks the record and hands it out through CloseViewWithSave before closing and
' disposing the view model, while Cancel closes and disposes without raising the event.
Imports System.Windows
Imports Finanzmanager.Funktionen.Allgemeines
Imports Microsoft.Practices.Unity
Imports Finanzmanager.PrivateTypes.Enum

Namespace Finanzmanager.ViewModel.Window
    Public Class EditRecord
        Inherits Base.ViewModelBase

        Public Sub New(Container As IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            ' UserID is taken from the active user at construction, so the record belongs to
            ' whoever is logged in when the dialog opens.
            Eintrag = New PrivateTypes.Class.Record With {.UserID = ProgrammInfos.AktiverUser.ID}
            IsDateVisible = Visibility.Visible
            IsBezeichnerVisible = Visibility.Visible
            IsEinnahmeVisible = Visibility.Visible
            IsAusgabeVisible = Visibility.Visible
            IsBetragVisible = Visibility.Visible
            ' The Bezeichnung box starts unfocused, which makes TextBoxVerFocused return True, so
            ' initial focus goes to the box bound to that property.
            TextBoxBezFocused = False

            CreateCommands()
        End Sub

        Public Event CloseViewWithSave(Eintrag As PrivateTypes.Class.Record)

        Public Property Eintrag() As PrivateTypes.Class.Record
        Public Property IsDateVisible() As Visibility
        Public Property IsBezeichnerVisible() As Visibility
        Public Property IsEinnahmeVisible() As Visibility
        Public Property IsAusgabeVisible() As Visibility
        Public Property IsBetragVisible() As Visibility

        Public ReadOnly Property KategorienListe As List(Of PrivateTypes.Class.Category)
            Get
                ' With no categories loaded, a single placeholder category is offered, named with
                ' the localized hint in parentheses, so the list is never empty; the OK check
                ' rejects a record carrying that name.
                If ProgrammInfos.AlleKategorien.Count = 0 Then
                    Return New List(Of PrivateTypes.Class.Category)({New PrivateTypes.Class.Category With {.Name = "(" & lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen") & ")"}})
                Else
                    Return ProgrammInfos.AlleKategorien
                End If
            End Get
        End Property

        Public Enum RdbArt
            Einnahme = 0
            Ausgabe = 1
        End Enum

        Public Property RdbIscecked As RdbArt
            Get
                ' An empty Art defaults to "Ausgabe" and is stored back, so an unset record is
                ' shown and saved as an expense.
                If String.IsNullOrEmpty(Eintrag.Art) Then
                    Eintrag.Art = "Ausgabe"
                    Return RdbArt.Ausgabe
                ElseIf Eintrag.Art = "Ausgabe" Then
                    Return RdbArt.Ausgabe
                Else
                    Return RdbArt.Einnahme
                End If

            End Get
            Set(value As RdbArt)
                If value = RdbArt.Ausgabe Then
                    Eintrag.Art = "Ausgabe"
                Else
                    Eintrag.Art = "Einnahmen"
                End If

                OnPropertyChanged("RdbIscecked")
            End Set
        End Property

        Public Property TextBoxBezFocused As Boolean

        Public ReadOnly Property TextBoxVerFocused As Boolean
            Get
                If TextBoxBezFocused = True Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Property SelectedKategorie As PrivateTypes.Class.Category
            Get
                ' The category is matched by name, and on a hit its ID is copied into the record,
                ' so binding the selection keeps KategorieID in step with Kategorie; no match
                ' yields Nothing and leaves the ID unchanged.
                Dim Result = ProgrammInfos.AlleKategorien.Find(Function(item As PrivateTypes.Class.Category) item.Name = Eintrag.Kategorie)
                If IsNothing(Result) Then Return Nothing

                Eintrag.KategorieID = Result.ID

                Return Result
            End Get
            Set(value As PrivateTypes.Class.Category)
                Eintrag.Kategorie = value.Name
                OnPropertyChanged("SelectedKategorie")
            End Set
        End Property

#Region "Commands"

        Private Sub CreateCommands()
            ' Both commands route to CommandFired, which tells them apart by the string passed as
            ' its parameter.
            _Commands.Clear()

            Dim CommandAction As New Action(Of Object)(AddressOf CommandFired)

            _Commands.Add("CmdCancel", New PrivateTypes.Class.Command("CmdCancel", lng.GetValue("NewRecord", "CmdCancel", "Abbrechen"), New Special.RelayCommand(CommandAction, Nothing)))
            _Commands.Add("CmdOk", New PrivateTypes.Class.Command("CmdOk", lng.GetValue("NewRecord", "CmdOk", "Ok"), New Special.RelayCommand(CommandAction, Nothing)))
        End Sub

        Private Sub CommandFired(CommandTag As Object)
            If IsNothing(CommandTag) Then Exit Sub

            Select Case CStr(CommandTag)
                Case "CmdCancel"
                    CloseView = True
                    Me.Dispose()
                Case "CmdOk"

                    Dim Message As String

                    ' The record is rejected when the category is the placeholder from
                    ' KategorienListe, when Verwendungszweck or Kategorie is empty, or when the
                    ' Bezeichnung field is visible but blank; a hidden Bezeichnung field is not
                    ' checked.
                    If TextContains(Eintrag.Kategorie, "(" & lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen") & ")") OrElse String.IsNullOrEmpty(Eintrag.Verwendungszweck) OrElse String.IsNullOrEmpty(Eintrag.Kategorie) OrElse (IsBezeichnerVisible = Visibility.Visible AndAlso (String.IsNullOrWhiteSpace(Eintrag.Bezeichnung))) Then
                        ' The message's #Placeholder# token is replaced with the same localized
                        ' placeholder text, so the user sees the exact value to avoid.
                        Message = ReplaceString(lng.GetValue("Global", "NewRecordError", "Es wurde nicht alles korrekt ausgefüllt.Bitte achten Sie darauf dass kein Feld leer ist oder die Kategorie nicht den Wert ""#Placeholder#"" enthält."), "#Placeholder#", lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen"))
                        MsgBox(Message)
                        Exit Sub
                    End If

                    ' The event is raised before Dispose, so handlers receive the record while the
                    ' view model is still intact.
                    RaiseEvent CloseViewWithSave(Eintrag)
                    CloseView = True
                    Me.Dispose()
            End Select
        End Sub
#End Region

    End Class
End Namespace
