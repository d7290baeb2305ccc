' Backs the page listing the income and expense records of the selected month. It offers adding,
' printing, transferring (rebooking) and deleting records, plus list click and double-click
' commands. A single click on an item enables the transfer and delete buttons. Switching to the
' view or any change of Monatsdatensätze disables them again. Editing and transferring both open
' the EditRecord dialog through EintragBearbeiten and differ only in the save handler attached to
' CloseViewWithSave. After each database write, ContentReader.ReadAll(False) reloads the data.
Imports Finanzmanager.Funktionen
Imports Finanzmanager.Datenbank

Namespace Finanzmanager.ViewModel.Usercontrols
Public Class RevExpenPage
    Inherits WorkspaceBase

    ''' <summary>
    ''' Enable flags for the transfer and delete buttons. They are exposed read-only and raised by
    ''' hand wherever they change.
    ''' </summary>
    Private _CmdTransferIsEnabled As Boolean = False
    Private _CmdDeleteIsEnabled As Boolean = False
    ''' <summary>
    ''' WithEvents field holding ProgrammInfos, so its PropertyChanged reaches
    ''' ProgrammInfos_PropertyChanged.
    ''' </summary>
    Private WithEvents _ProgrammInfos As PrivateTypes.Class.ProgrammInfos = Me.ProgrammInfos

    Public Sub New(Container As Microsoft.Practices.Unity.IUnityContainer, Name As String)
        MyBase.New(Container, Name)
        CreateCommands()
    End Sub

#Region " Properties "
    Public ReadOnly Property CmdTransferIsEnabled() As Boolean
        Get
            Return Me._CmdTransferIsEnabled
        End Get
    End Property

    Public ReadOnly Property CmdDeleteIsEnabled() As Boolean
        Get
            Return Me._CmdDeleteIsEnabled
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Resets both buttons on entering the view, so a selection made earlier does not leave them
    ''' enabled.
    ''' </summary>
    Public Overrides Sub isSwitchToView()
        Me._CmdTransferIsEnabled = False
        OnPropertyChanged("CmdTransferIsEnabled")
        Me._CmdDeleteIsEnabled = False
        OnPropertyChanged("CmdDeleteIsEnabled")
    End Sub
    Private Sub CreateCommands()
        'Delete Attached commands
        Me._Commands.Clear()
        Me.AttachedCommands.Clear()
        'Create Attached commands
        Me.AttachedCommands.Add("ListviewDoubleClick", New AttachedCommandBehavior.SimpleCommand With {.ExecuteDelegate = AddressOf Me.ListViewItemDoubleClicked, .CanExecuteDelegate = Function() (Me.ProgrammInfos.Monatsdatensätze.Count > 0)})
        Me.AttachedCommands.Add("ListviewClick", New AttachedCommandBehavior.SimpleCommand With {.ExecuteDelegate = AddressOf Me.ListViewItemClicked, .CanExecuteDelegate = Function() (Me.ProgrammInfos.Monatsdatensätze.Count > 0)})
        'Create Commands
        Dim CmdFired As New System.Action(Of Object)(AddressOf Me.CommandFired)
        Me._Commands.Add("CmdNewRecord", New PrivateTypes.Class.Command("CmdNewRecord", lng.GetValue("RevExpenPage", "CmdNewRecord", "Einnahme/Ausgabe hinzufügen"), New Finanzmanager.Special.RelayCommand(CmdFired, Nothing)))
        Me._Commands.Add("CmdPrint", New PrivateTypes.Class.Command("CmdPrint", lng.GetValue("Global", "CmdPrint", "Drucken"), New Finanzmanager.Special.RelayCommand(CmdFired, Nothing)))
        ' CmdFired is reused. Transfer and delete get their own handlers, which receive the
        ' selected record as their parameter.
        CmdFired = New System.Action(Of Object)(AddressOf Me.CommandTransfer)
        Me._Commands.Add("CmdTransfer", New PrivateTypes.Class.Command("CmdTransfer", lng.GetValue("RevExpenPage", "CmdTransfer", "Umbuchen"), New Finanzmanager.Special.RelayCommand(CmdFired, Nothing)))
        CmdFired = New System.Action(Of Object)(AddressOf Me.CommandDelete)
        Me._Commands.Add("CmdDelete", New PrivateTypes.Class.Command("CmdDelete", lng.GetValue("RevExpenPage", "CmdDelete", "Löschen"), New Finanzmanager.Special.RelayCommand(CmdFired, Nothing)))
    End Sub
    Private Sub ProgrammInfos_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ProgrammInfos.PropertyChanged
        ' Other property changes leave the button state untouched.
        If e.PropertyName = "Monatsdatensätze" Then
            Me._CmdTransferIsEnabled = False
            OnPropertyChanged("CmdTransferIsEnabled")
            Me._CmdDeleteIsEnabled = False
            OnPropertyChanged("CmdDeleteIsEnabled")
        End If
    End Sub
    ''' <summary>
    ''' The dialog gets a new Record filled via InsertInMe from the selected one, not the list item
    ''' itself. An Aktion other than "Bearbeiten" or "Umbuchen" shows the dialog with no save
    ''' handler attached.
    ''' </summary>
    Private Sub EintragBearbeiten(ByVal Eintrag As PrivateTypes.Class.Record, ByVal Aktion As String, ByVal WindowTitle As String)
        Dim WC As Special.WindowController = Me.IUContainer.Resolve(Of Special.WindowController)()
        Dim WorkViewModel As ViewModel.Window.EditRecord
        WorkViewModel = Me.IUContainer.Resolve(Of ViewModel.Window.EditRecord)(New Microsoft.Practices.Unity.ParameterOverride("Name", WindowTitle))
        With WorkViewModel
            .Eintrag = New PrivateTypes.Class.Record With {.InsertInMe = Eintrag}
            .IsBezeichnerVisible = Windows.Visibility.Collapsed
        End With
        Select Case Aktion
            Case "Bearbeiten"
                AddHandler WorkViewModel.CloseViewWithSave, AddressOf EingabeSpeichern
            Case "Umbuchen"
                AddHandler WorkViewModel.CloseViewWithSave, AddressOf EingabeUmbuchen
        End Select
        WC.ShowDialog(WorkViewModel, Nothing)
    End Sub
    Private Sub EingabeSpeichern(ByVal Eingabe As PrivateTypes.Class.Record)
        'Datensatz updaten
        Dim MonatSchreiben As Content.MonatSchreiben = Me.IUContainer.Resolve(Of Content.MonatSchreiben)()
        ' Matches the row by ID in the table for the selected year. The list is reloaded only if
        ' Update returns True.
        Dim WhereClause As String = "ID=" & Eingabe.ID.ToString
        If MonatSchreiben.Update(Repository.Datenbank.Connection, Me.ProgrammInfos.AusgewähltesJahr, Eingabe, WhereClause) = True Then
            'Monatsdatensätze neu einlesen
            Me.IUContainer.Resolve(Of Data.Reader.ContentReader)().ReadAll(False)
        End If
    End Sub
    Private Sub EingabeUmbuchen(ByVal Eingabe As PrivateTypes.Class.Record)
        ' The month is recomputed from the possibly edited date, so moving a date also moves the
        ' record to another month.
        Eingabe.Monat = Eingabe.Datum.Month
        'Insert des Datensatzes in MonatYY prüfen
        If Eingabe.Datum.Year.ToString() = Me.ProgrammInfos.AusgewähltesJahr Then
            'Jahr stimmt überein -> Update durchführen
            Me.IUContainer.Resolve(Of Content.MonatSchreiben).Update(Repository.Datenbank.Connection, Me.ProgrammInfos.AusgewähltesJahr, Eingabe, "ID=" & Eingabe.ID.ToString)
        Else
            'Jahr stimmt nicht überein -> Datensatz "umbuchen"
            Dim Success As Boolean = False
            ' Success is the negation of InsertInto. If InsertInto returns True, Success is False
            ' and the original row is deleted from the selected year's table. If it returns False,
            ' the original stays.
            Success = Not Me.IUContainer.Resolve(Of Content.MonatSchreiben).InsertInto(Repository.Datenbank.Connection, Eingabe.Monat, Eingabe.Datum.Year.ToString, Eingabe)
            If Success = False Then Me.IUContainer.Resolve(Of Content.MonatSchreiben).Delete(Repository.Datenbank.Connection, Me.ProgrammInfos.AusgewähltesJahr, "ID=" & Eingabe.ID.ToString)
        End If
        ' Reloads in both branches, whatever the write result.
        Me.IUContainer.Resolve(Of Data.Reader.ContentReader)().ReadAll(False)
    End Sub
    Private Sub CommandFired(ByVal CommandTag As Object)
        If IsNothing(CommandTag) Then Exit Sub
        Dim WC As Special.WindowController = Me.IUContainer.Resolve(Of Special.WindowController)()
        Dim WorkViewModel As ViewModel.Window.MonatseintragAnlegen
        Select Case CommandTag.ToString
            ' Only opens the creation dialog; this method does no reload of its own.
            Case "CmdNewRecord"
                WorkViewModel = Me.IUContainer.Resolve(Of ViewModel.Window.MonatseintragAnlegen)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("MonatseintragAnlegen", "Title", "Einnahme oder Ausgabe anlegen")))
                WC.ShowDialog(WorkViewModel, Nothing)
            Case "CmdPrint"
                Me.IUContainer.Resolve(Of Funktionen.Print)().PrintCurrentMonth()
        End Select
    End Sub
    Private Sub CommandTransfer(ByVal Parameter As Object)
        ' A Nothing parameter means no selected item, so the transfer button is disabled instead.
        If IsNothing(Parameter) = True Then
            Me._CmdTransferIsEnabled = False
            OnPropertyChanged("CmdTransferIsEnabled")
            Exit Sub
        End If
        Dim MonatsdatenEintrag As PrivateTypes.Class.Record = Parameter
        EintragBearbeiten(MonatsdatenEintrag, "Umbuchen", lng.GetValue("EditRecord", "TitleTransfer", "Einnahme oder Ausgabe umbuchen"))
    End Sub
    Private Sub CommandDelete(ByVal Parameter As Object)
        If IsNothing(Parameter) = True Then
            Me._CmdDeleteIsEnabled = False
            OnPropertyChanged("CmdDeleteIsEnabled")
            Exit Sub
        End If
        Dim MonatsdatenEintrag As PrivateTypes.Class.Record = Parameter
        'Messagebox zur Bestätigung ausgeben
        Dim DeleteMessage As String = ReplaceString(lng.GetValue("RevExpenPage", "DeleteRecordMessage", "Möchten Sie den Eintrag ""#Placeholder#"" wirklich löschen?"), "#Placeholder#", MonatsdatenEintrag.Verwendungszweck)
        ' Only a Yes answer deletes and reloads.
        If MsgBox(DeleteMessage, vbYesNo) = vbYes Then
            'Eintrag löschen
            Me.IUContainer.Resolve(Of Content.MonatSchreiben).Delete(Repository.Datenbank.Connection, Me.ProgrammInfos.AusgewähltesJahr, "ID=" & MonatsdatenEintrag.ID.ToString)
            Me.IUContainer.Resolve(Of Data.Reader.ContentReader)().ReadAll(False)
        End If
    End Sub
    Private Sub ListViewItemDoubleClicked(ByVal sender As Object)
        ' Like a single click with no item, this disables only the transfer button.
        If IsNothing(sender) = True Then
            Me._CmdTransferIsEnabled = False
            OnPropertyChanged("CmdTransferIsEnabled")
            Exit Sub
        End If
        Dim MonatsdatenEintrag As PrivateTypes.Class.Record = sender
        EintragBearbeiten(MonatsdatenEintrag, "Bearbeiten", lng.GetValue("EditRecord", "TitleEdit", "Einnahme oder Ausgabe bearbeiten"))
    End Sub
    Private Sub ListViewItemClicked(ByVal sender As Object)
        ' With no item, only the transfer flag is cleared. The delete flag keeps its previous
        ' value.
        If IsNothing(sender) = True Then
            Me._CmdTransferIsEnabled = False
            OnPropertyChanged("CmdTransferIsEnabled")
            Exit Sub
        End If
        Me._CmdTransferIsEnabled = True
        OnPropertyChanged("CmdTransferIsEnabled")
        Me._CmdDeleteIsEnabled = True
        OnPropertyChanged("CmdDeleteIsEnabled")
    End Sub
#End Region

End Class
End Namespace
