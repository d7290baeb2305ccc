' Hosts a two-tab window for adding a month entry. Tab 0 shows a NewRecord view model for manual
' input, and tab 1 shows a NewRecordTemplate view model for picking a template. Changing
' SelectedTabItem swaps the view model held in ActiveWorkspace and wires its events back to this
' class. Picking a template switches back to tab 0 with a NewRecord prefilled from it. Saving
' checks the entry, writes it to the selected month and year, optionally stores it as a template,
' reloads the content and closes the window.
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Datenbank.Content
Imports Finanzmanager.ViewModel.Usercontrols
Imports Finanzmanager.Data.Repositories
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.PrivateTypes.Enum
Imports Finanzmanager.Funktionen.Allgemeines

Namespace Finanzmanager.ViewModel.Window
    Public Class MonatseintragAnlegen
        Inherits Base.ViewModelBase

        Public Sub New(Container As IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            CreateCommands()
            ' Setting the property rather than the field runs SelectedTabItem_Changed, so the
            ' window opens with the manual-entry workspace already built.
            SelectedTabItem = 0
        End Sub

        Public ReadOnly Property GetDialogResult As WindowResults = WindowResults.Close
        Public ReadOnly Property ActiveWorkspace As Base.ViewModelBase

        Private _SelectedTabItem As Integer = 0
        Public Property SelectedTabItem As Integer
            Get
                Return _SelectedTabItem
            End Get
            Set(value As Integer)
                ' The change handler runs before the field is updated and works only from the new
                ' index it is given.
                SelectedTabItem_Changed(value)
                _SelectedTabItem = value
                OnPropertyChanged("SelectedTabItem")
            End Set
        End Property
#Region "Commands"

        Private Sub CreateCommands()
            _Commands.Clear()
        End Sub

#End Region

#Region "Property Change"
        Private Sub SelectedTabItem_Changed(ItemIndex As Integer)
            Select Case ItemIndex
                Case 0

                    ' If a view model of this tab's type is already active, it is kept; otherwise the
                    ' previous one is disposed and replaced. Indexes other than 0 and 1 do nothing.
                    If Not IsNothing(ActiveWorkspace) AndAlso ActiveWorkspace.GetType Is GetType(NewRecord) Then
                        ' Already shown; keep it.
                    Else
                        If Not IsNothing(ActiveWorkspace) Then ActiveWorkspace.Dispose()

                        Dim CurrentViewModel As NewRecord = IUContainer.Resolve(Of NewRecord)(New ParameterOverride("Name", "NewRecord"))
                        ' Setting TextBoxVerFocused makes the fresh record view open with that box
                        ' focused.
                        CurrentViewModel.TextBoxVerFocused = True

                        ' Both close events are routed here, so this window, not the nested view
                        ' model, decides when to close and where the record is saved.
                        AddHandler CurrentViewModel.CloseViewWithoutSave, AddressOf FensterSchließen
                        AddHandler CurrentViewModel.CloseViewWithSave, AddressOf EingabeSpeichern

                        _ActiveWorkspace = CurrentViewModel
                        OnPropertyChanged("ActiveWorkspace")
                    End If
                Case 1

                    If Not IsNothing(ActiveWorkspace) AndAlso ActiveWorkspace.GetType Is GetType(NewRecordTemplate) Then
                        ' Already shown; keep it.
                    Else
                        If Not IsNothing(ActiveWorkspace) Then ActiveWorkspace.Dispose()
                        Dim CurrentViewModel As NewRecordTemplate = IUContainer.Resolve(Of NewRecordTemplate)(New ParameterOverride("Name", "NewRecordTemplate"))

                        _ActiveWorkspace = CurrentViewModel
                        ' VorlageVerwendet delivers the chosen template record to
                        ' VorlageVerwenden.
                        AddHandler CurrentViewModel.VorlageVerwendet, AddressOf VorlageVerwenden
                        OnPropertyChanged("ActiveWorkspace")
                    End If
            End Select
        End Sub

#End Region

#Region "Methods"

        Private Sub VorlageVerwenden(Vorlage As Record)
            ' The field is set directly so the tab moves to 0 without running
            ' SelectedTabItem_Changed, which would build a blank NewRecord; a prefilled one is
            ' built below instead.
            Me._SelectedTabItem = 0
            OnPropertyChanged("SelectedTabItem")
            Dim CurrentViewModel As NewRecord = IUContainer.Resolve(Of NewRecord)(New ParameterOverride("Name", "NewRecord"))
            With CurrentViewModel
                ' Art, Verwendungszweck, Notiz and the category are copied from the template but
                ' the amount is not, and the amount box's focus flag is set because that value is
                ' still to be entered.
                .Art = Vorlage.Art
                .Verwendungszweck = Vorlage.Verwendungszweck
                .Notiz = Vorlage.Notiz
                ' The category is looked up by name among the loaded categories; if none matches,
                ' Kategorie becomes Nothing.
                .Kategorie = ProgrammInfos.AlleKategorien.Find(Function(item As Category) item.Name = Vorlage.Kategorie)
                .TextBoxBetragFocused = True
            End With
            _ActiveWorkspace = CurrentViewModel

            OnPropertyChanged("ActiveWorkspace")
            AddHandler CurrentViewModel.CloseViewWithoutSave, AddressOf FensterSchließen
            AddHandler CurrentViewModel.CloseViewWithSave, AddressOf EingabeSpeichern
        End Sub

        Private Sub EingabeSpeichern(Eingabe As Record, SaveAsTemplate As Boolean)


            ' This is the same check as in the edit dialog, minus the Bezeichnung test: a
            ' placeholder category or an empty Verwendungszweck or Kategorie shows the localized
            ' error and keeps the window open.
            If TextContains(Eingabe.Kategorie, "(" & lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen") & ")") OrElse String.IsNullOrEmpty(Eingabe.Verwendungszweck) OrElse String.IsNullOrEmpty(Eingabe.Kategorie) Then
                Dim MessageSend As String = ReplaceString(lng.GetValue("Global", "NewRecordError", "Es wurde nicht alles korrekt ausgefüllt.Bitte achten Sie darauf dass kein Feld leer ist oder die Kategorie nicht den Wert ""#Placeholder#"" enthält."), "#Placeholder#", lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen"))
                MsgBox(MessageSend)
                Exit Sub
            End If

            Dim Schreiber As MonatSchreiben = IUContainer.Resolve(Of MonatSchreiben)()
            With Repository
                ' The entry goes into the currently selected month and year; if InsertInto returns
                ' False, nothing else happens and the window stays open.
                If Schreiber.InsertInto(.Datenbank.Connection, .ProgrammInfos.AusgwählterMonat, .ProgrammInfos.AusgewähltesJahr, Eingabe) Then
                    If SaveAsTemplate Then
                        ' Betrag is zeroed only after the month insert, so the month entry keeps
                        ' its amount while the template is stored with 0; the change is also
                        ' visible on the Eingabe object the caller passed in.
                        Eingabe.Betrag = 0
                        IUContainer.Resolve(Of Vorlagen)().InsertInto(.Datenbank.Connection, Eingabe)
                    End If
                    ' Content is reloaded with ReadAll(False) so views see the new entry before
                    ' this window closes and is disposed.
                    IUContainer.Resolve(Of Data.Reader.ContentReader)().ReadAll(False)
                    CloseView = True
                    Me.Dispose()
                End If
            End With
        End Sub

        Private Sub FensterSchließen()
            ' This only flags the window to close; unlike the save path, it does not dispose the
            ' view model.
            CloseView = True
        End Sub

#End Region
    End Class
End Namespace
