' Backs the dialog for entering a new income or expense record. The field values sit in notifying
' properties bound to the view, and the income or expense choice is stored as the Art text through
' RdbIscecked. On Ok the values are copied into a new Record, completed with the selected month
' and the active user from ProgrammInfos. The record is then passed, with the template flag,
' through CloseViewWithSave; Cancel raises CloseViewWithoutSave. Nothing here stores the record,
' so saving is left to whoever handles these events.
Imports System.Windows
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Datenbank.Prüfungen
Imports Finanzmanager.Funktionen.Allgemeines
Imports Finanzmanager.PrivateTypes.Class
Namespace Finanzmanager.ViewModel.Usercontrols

    Public Class NewRecord : Inherits Base.ViewModelBase

#Region "Event-Delegates"


        Public Delegate Sub CloseViewWithoutSaveEventHandler()
        ''' <summary>
        ''' Receives the finished record and whether it should also be kept as a template.
        ''' </summary>
        Public Delegate Sub CloseViewWithSaveEventHandler(ByVal Eintrag As Record, ByVal SaveAsTemplate As Boolean)

#End Region
#Region "Events"


        Public Event CloseViewWithoutSave As CloseViewWithoutSaveEventHandler
        Public Event CloseViewWithSave As CloseViewWithSaveEventHandler

#End Region
#Region "Variabeln"

        Public Enum RdbArt
            Einnahme
            Ausgabe
        End Enum

#End Region
#Region "Properties"


        Private _Verwendungszweck As String = String.Empty
        Public Property Verwendungszweck As String
            Get
                Return _Verwendungszweck
            End Get
            Set(ByVal value As String)
                _Verwendungszweck = value
                OnPropertyChanged("Verwendungszweck")
            End Set
        End Property

        ''' <summary>
        ''' Starts at zero.
        ''' </summary>
        Private _Betrag As Decimal = New Decimal
        Public Property Betrag As Decimal
            Get
                Return _Betrag
            End Get
            Set(ByVal value As Decimal)
                _Betrag = value
                OnPropertyChanged("Betrag")
            End Set
        End Property

        Private _Notiz As String = String.Empty
        Public Property Notiz As String
            Get
                Return _Notiz
            End Get
            Set(ByVal value As String)
                _Notiz = value
                OnPropertyChanged("Notiz")
            End Set
        End Property

        Private _Kategorie As Category
        Public Property Kategorie As Category
            Get
                Return _Kategorie
            End Get
            Set(ByVal value As Category)
                _Kategorie = value
                OnPropertyChanged("Kategorie")
            End Set
        End Property

        Private _RdbIscecked As RdbArt = RdbArt.Einnahme

        ''' <summary>
        ''' Set when the view model is created, so the date defaults to the moment the dialog
        ''' opened.
        ''' </summary>
        Private _Datum As Date = Now
        Public Property Datum As Date
            Get
                Return _Datum
            End Get
            Set(ByVal value As Date)
                _Datum = value
                OnPropertyChanged("Datum")
            End Set
        End Property

        ''' <summary>
        ''' Holds "Ausgabe" for expenses and "Einnahmen" for income when set through RdbIscecked. It
        ''' raises no change notification of its own and is copied to Record.Art on Ok.
        ''' </summary>
        Public Property Art As String = String.Empty
        Public ReadOnly Property KategorienListe As List(Of Category)
            Get
                ' With no categories loaded, a single placeholder entry is returned so the list is
                ' never empty; its name asks the user to create a category first. Otherwise the
                ' shared ProgrammInfos list itself is returned.
                If ProgrammInfos.AlleKategorien.Count = 0 Then
                    Return New List(Of Category)(New Category() {New Category With {.Name = "(" & lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen") & ")"}})
                Else
                    Return ProgrammInfos.AlleKategorien
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the choice through Art rather than through _RdbIscecked. An empty Art
        ''' becomes "Ausgabe" on the first read, so a new dialog starts as an expense. Any text
        ''' other than "Ausgabe", including "Einnahmen", reads back as Einnahme.
        ''' </summary>
        Public Property RdbIscecked As RdbArt
            Set(value As RdbArt)
                If value = RdbArt.Ausgabe Then
                    Me.Art = "Ausgabe"
                Else
                    Me.Art = "Einnahmen"
                End If
                OnPropertyChanged("RdbIscecked")
            End Set
            Get
                If String.IsNullOrEmpty(Art) Then
                    Art = "Ausgabe"
                    Return RdbArt.Ausgabe
                End If
                If Art = "Ausgabe" Then
                    Return RdbArt.Ausgabe
                Else
                    Return RdbArt.Einnahme
                End If
            End Get
        End Property

        ''' <summary>
        ''' Passed along with the record in CloseViewWithSave.
        ''' </summary>
        Public Property UseAsTemplate As Boolean = False


        Private _TextBoxBetragFocused As Boolean = False
        Public Property TextBoxBetragFocused As Boolean
            Get
                Return _TextBoxBetragFocused
            End Get
            Set(ByVal value As Boolean)
                _TextBoxBetragFocused = value
                OnPropertyChanged("TextBoxBetragFocused")
            End Set
        End Property

        Private _TextBoxVerFocused As Boolean = False
        Public Property TextBoxVerFocused As Boolean
            Get
                Return _TextBoxVerFocused
            End Get
            Set(ByVal value As Boolean)
                _TextBoxVerFocused = value
                OnPropertyChanged("TextBoxVerFocused")
            End Set
        End Property

#End Region
#Region "Konstruktor"


        Public Sub New(Container As IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            CreateCommands()

        End Sub


#End Region
#Region "RelayCommand"


        Private Sub CreateCommands()
            _Commands.Clear()
            Dim Action As Action(Of Object) = AddressOf CommandFired
            _Commands.Add("CmdCancel", New Command("CmdCancel", lng.GetValue("Global", "CmdCancel", "Abbrechen"), New Special.RelayCommand(Action, Nothing)))
            _Commands.Add("CmdOk", New Command("CmdOk", lng.GetValue("Global", "CmdOk", "Ok"), New Special.RelayCommand(Action, Nothing)))
        End Sub

        Private Sub CommandFired(ByVal CommandTag As Object)

            If IsNothing(CommandTag) Then Exit Sub

            Select Case CType(CommandTag, String)
                Case "CmdCancel"
                    RaiseEvent CloseViewWithoutSave()

                Case "CmdOk"
                    Dim NewRecord As New Record
                    With NewRecord
                        .Art = Me.Art
                        .Betrag = Me.Betrag
                        .Datum = Me.Datum
                        ' With no category chosen, the record gets an empty name and ID 0. A
                        ' chosen placeholder from KategorienListe is passed on with its own name
                        ' and ID.
                        .Kategorie = If(IsNothing(Me.Kategorie), "", Me.Kategorie.Name)
                        .KategorieID = If(IsNothing(Me.Kategorie), 0, Me.Kategorie.ID)
                        ' Month and user come from global program state, not from this dialog.
                        .Monat = ProgrammInfos.AusgwählterMonat
                        .Notiz = Me.Notiz
                        .Verwendungszweck = Me.Verwendungszweck
                        .UserID = ProgrammInfos.AktiverUser.ID
                    End With
                    RaiseEvent CloseViewWithSave(NewRecord, Me.UseAsTemplate)
            End Select
        End Sub


#End Region
    End Class

End Namespace
