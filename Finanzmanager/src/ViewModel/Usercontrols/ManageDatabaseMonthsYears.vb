' Lets the user add a year to the database and delete months from years already there. Adding a
' year checks and creates a year table through TabellenVerwalten, then adds the year to
' ProgrammInfos.JahreInDatenbank. Deleting removes the active user's rows for the checked months,
' then reloads content and rebuilds the tree. The month tree is built on a background thread that
' checks each month of each known year, then handed to the UI thread through the
' MonatsListeAnzeigen event, which replaces TrvMonths. CanDelete stays False from the start of a
' rebuild until the new tree is shown.
Imports Finanzmanager.Datenbank.Content
Imports Finanzmanager.Data.Reader
Imports Finanzmanager.Funktionen.Allgemeines
Imports Finanzmanager.ViewModel.Control
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.Special.Comparer
Imports Finanzmanager.Datenbank.Tabellen
Imports System.Threading
Imports Finanzmanager.Datenbank.Prüfungen
Imports Microsoft.Practices.Unity
Imports System.Windows
Imports System.Windows.Threading
Imports System.Collections.ObjectModel

Namespace Finanzmanager.ViewModel.Usercontrols
    Public Class ManageDatabaseMonthsYears : Inherits Base.ViewModelBase


#Region "Delegates"
        ''' <summary>
        ''' Lets the dispatcher call UpdateMonatsListe again on the UI thread with the tree the
        ''' worker built.
        ''' </summary>
        Private Delegate Sub MonatsListeAnzeigenCallBack(ByVal TreeMonatsListe As TreeItem)
        ''' <summary>
        ''' Raised from the worker thread once the tree is complete; UpdateMonatsListe handles it.
        ''' </summary>
        Private Event MonatsListeAnzeigen(ByVal TreeMonatsListe As TreeItem)

#End Region
#Region "Properties"


        Private _AvailableYears As ObservableCollection(Of Object)
        Public Property AvailableYears As ObservableCollection(Of Object)
            Get
                Return _AvailableYears
            End Get
            Set(value As ObservableCollection(Of Object))
                _AvailableYears = value
                OnPropertyChanged("AvailableYears")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to next year, which is the second entry of AvailableYears; a current year of
        ''' 2024 gives 2025.
        ''' </summary>
        Public Property SelectedYear As Integer = Now.AddYears(1).Year

        ''' <summary>
        ''' Holds one placeholder node until the first tree arrives. After that, item 0 is always
        ''' the database root, and its children are the year nodes that the delete command walks.
        ''' </summary>
        Public Property TrvMonths As New ObservableCollection(Of TreeItem) From {New TreeItem(lng.GetValue("Global", "TrvCreateListNode", "Erstelle Liste..."))}

        ''' <summary>
        ''' Drives the can-execute check of CmdDelete, so deleting is offered only once a finished
        ''' tree has been placed in TrvMonths.
        ''' </summary>
        Private Property CanDelete As Boolean

#End Region
#Region "Konstruktor"


        Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
            MyBase.New(Container, Name)
            CreateCommands()

            Dim Years As New ObservableCollection(Of Object)
            ' Adds six entries: the current year and the five after it. i = 0 adds Now.Year and i
            ' = 1 to 5 add Now.AddYears(i).Year.
            For i As Byte = 0 To 5
                If i = 0 Then
                    Years.Add(Now.Year)
                Else
                    Years.Add(Now.AddYears(i).Year)
                End If
            Next
            AvailableYears = Years

            ' Starts the background build of the month tree; the constructor returns before the
            ' build finishes.
            CreateMonatsTreeviewStarter()

        End Sub

#End Region
#Region "RelayCommand"
        Private Sub CreateCommands()
            _Commands.Clear()
            Dim Action As Action(Of Object) = AddressOf CommandFired
            _Commands.Add("CmdAddYear", New Command("CmdAddYear", lng.GetValue("ManageDatabaseMonthsYears", "CmdAddYear", "Anlegen"), New Special.RelayCommand(Action, Nothing)))
            ' This is the only command given a can-execute function, and it is tied to CanDelete.
            _Commands.Add("CmdDelete", New Command("CmdDelete", lng.GetValue("Global", "CmdDelete", "Löschen"), New Special.RelayCommand(Action, Function() CanDelete)))
            _Commands.Add("CmdClose", New Command("CmdClose", lng.GetValue("Global", "CmdClose", "Beenden"), New Special.RelayCommand(Action, Nothing)))
        End Sub
        Private Sub CommandFired(ByVal CommandTag As Object)

            If IsNothing(CommandTag) Then Return
            Select Case CStr(CommandTag)
                Case "CmdClose"
                    CloseView = True



                Case "CmdAddYear"

                    If IsNothing(SelectedYear) = False Then
                        ' Rejects zero or negative years before any table is touched.
                        If SelectedYear <= 0 Then Return

                        ' An existing year only produces the message below and is not created a
                        ' second time.
                        If IUContainer.Resolve(Of TabellenVerwalten)().TableExists(SelectedYear) = False Then
                            If IUContainer.Resolve(Of TabellenVerwalten)().CreateTable("YearTable", SelectedYear) = True Then

                                ' Copies the year list, adds the new year and sorts it with
                                ' SortListOfString, then assigns the whole list back to
                                ' JahreInDatenbank.
                                Dim YearList As New List(Of String)(ProgrammInfos.JahreInDatenbank)
                                YearList.Add(SelectedYear)
                                YearList.Sort(New SortListOfString)
                                ProgrammInfos.JahreInDatenbank = YearList
                                MsgBox(lng.GetValue("ManageDatabaseMonthsYears", "YearCreated", "Jahr wurde angelegt."))
                            Else
                                MsgBox(lng.GetValue("ManageDatabaseMonthsYears", "YearNotCreated", "Jahr konnte nicht erstellt werden!"), MsgBoxStyle.Exclamation)
                            End If
                        Else
                            MsgBox(ReplaceString(lng.GetValue("ManageDatabaseMonthsYears", "TableExists", "Jahr ""#Placeholder#"" existiert bereits!"), "#Placeholder#", CStr(SelectedYear)))
                        End If

                    End If

                Case "CmdDelete"
                    If MsgBox(lng.GetValue("ManageDatabaseMonthsYears", "DeleteMonths", "Wollen Sie diese(n) Monat(e) wirklich löschen?" _
                                          ), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                        ' Maps each year node's name to the month numbers checked under it. Years
                        ' with nothing checked get no entry, so an empty map means no month was
                        ' selected.
                        Dim DeleteCrolection As New Dictionary(Of String, List(Of String))
                        For Each Node In TrvMonths(0).Children
                            Dim SelectedMonths = GetSelectedMonths(Node.Name)
                            If SelectedMonths.Count > 0 Then DeleteCrolection.Add(Node.Name, SelectedMonths)
                        Next

                        If DeleteCrolection.Count = 0 Then
                            MsgBox(lng.GetValue("ManageDatabaseMonthsYears", "NoMonthsSelected", "Es wurde kein Monat ausgewählt."))
                        Else
                            Dim Schreiben As MonatSchreiben = IUContainer.Resolve(Of MonatSchreiben)()

                            For Each Key In DeleteCrolection.Keys
                                For Each Monat In DeleteCrolection(Key)
                                    ' The year name is passed as the table argument, and each
                                    ' delete is limited to the active user and one month. Checking
                                    ' March and May under 2024 gives two calls on 2024, one with
                                    ' Monat='3' and one with Monat='5'.
                                    Schreiben.Delete(Datenbank.Connection, Key, "(UserID='" & ProgrammInfos.AktiverUser.ID & "' And Monat='" & Monat & "')")

                                Next

                            Next

                            ' Reloads program content after the deletes, then rebuilds the tree,
                            ' which also disables delete again until the new tree is shown.
                            IUContainer.Resolve(Of ContentReader)().ReadAll(False)
                            CreateMonatsTreeviewStarter()
                        End If
                    End If
            End Select
        End Sub

#End Region
#Region "Methods"
        Private Sub CreateMonatsTreeviewStarter()
            ' Cleared before the worker starts, so delete stays disabled while TrvMonths may still
            ' show the previous tree or the placeholder.
            CanDelete = False

            Dim MonatsListeThreadStart As New ThreadStart(AddressOf CreateMonatsTreeview)
            Dim MonatsListeThread As New Thread(MonatsListeThreadStart)
            ' The build runs off the UI thread because it makes up to twelve database checks for
            ' each year.
            MonatsListeThread.Start()
        End Sub
        Private Sub CreateMonatsTreeview()

            Dim TreeMonatsliste As New Control.TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank"))

            For Each Jahr In ProgrammInfos.JahreInDatenbank

                ' The year node is kept in MonatsListeDesJahres because NewNode is reused below
                ' for the month nodes.
                Dim NewNode As New Control.TreeItem(Jahr)
                NewNode.IsExpanded = False
                Dim MonatsListeDesJahres As TreeItem = NewNode

                For Monat As Byte = 1 To 12
                    ' A month is added only if MonatHatEintrag reports entries for the active user
                    ' in that year. The month number goes into Tag as a string, and that string is
                    ' what GetSelectedMonths later returns.
                    If IUContainer.Resolve(Of MonatPrüfen)().MonatHatEintrag(Datenbank.Connection, CStr(Monat), Jahr, ProgrammInfos.AktiverUser.ID) = True Then
                        With MonatsListeDesJahres.Children
                            NewNode = New Control.TreeItem(MonatsnummerToName(Monat))
                            NewNode.IsExpanded = False
                            NewNode.Tag = CStr(Monat)
                            .Add(NewNode)
                        End With
                    End If

                Next Monat
                ' Years with no month entries are left out of the tree.
                If MonatsListeDesJahres.Children.Count > 0 Then TreeMonatsliste.Children.Add(MonatsListeDesJahres)
            Next

            TreeMonatsliste.Initialize(TreeMonatsliste)
            RaiseEvent MonatsListeAnzeigen(TreeMonatsliste)
        End Sub
        Private Sub UpdateMonatsListe(ByVal Liste As TreeItem) Handles Me.MonatsListeAnzeigen
            ' On a worker thread the call is sent again through Dispatcher.Invoke, which waits
            ' until the UI thread has run this method with the same tree. TrvMonths is bound to
            ' the view, so it is changed only on the UI thread.
            If Application.Current.Dispatcher.Thread.Equals(Thread.CurrentThread) Then
                TrvMonths.Clear()
                TrvMonths.Add(Liste)
                OnPropertyChanged("TrvMonths")
                ' This is the only place delete becomes available, after the new tree is in place.
                CanDelete = True
            Else
                Application.Current.Dispatcher.Invoke(New MonatsListeAnzeigenCallBack(AddressOf UpdateMonatsListe), New Object() {Liste})
            End If
        End Sub
        Private Function GetSelectedMonths(ByVal Jahr As String) As List(Of String)
            Try
                ' Returns the Tag values of selected nodes whose parent's name matches Jahr,
                ' ignoring case. Only month nodes are given a Tag when the tree is built, so the
                ' result is month numbers such as "3" and "5".
                Dim TreeJahrRoot As TreeItem = TrvMonths(0)
                If Not IsNothing(TreeJahrRoot) Then
                    Dim NewList As New List(Of String)
                    For Each TreeMonth In TreeItem.GetSelectedNodes(True, TreeJahrRoot)
                        If Not IsNothing(TreeMonth.Tag) And Not IsNothing(TreeMonth.Parent) Then
                            If TreeMonth.Parent.Name.ToString.ToLower = Jahr.ToLower Then NewList.Add(TreeMonth.Tag.ToString)
                        End If
                    Next
                    Return NewList
                Else
                    Return New List(Of String)
                End If

            Catch ex As Exception
                ' Any failure shows a message and returns an empty list, so the delete command
                ' simply skips that year.
                MsgBox(lng.GetValue("ExportToExcel", "GetMonthsError", "Beim Ermitteln der markierten Monate ist ein Fehler aufgetreten.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                Return New List(Of String)
            End Try
        End Function
#End Region

    End Class

End Namespace
