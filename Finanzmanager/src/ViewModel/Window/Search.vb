' View model for a search window that looks through the records of every year in the database,
' either by exact category name or by a wildcard substring match over the fields the user ticks.
' The search command turns off both window commands and runs CreateResult on a BackgroundWorker.
' The completed handler turns them back on, rebuilds the commands and refills SearchResult, or
' reports the error. Records of users who hide their data are left out unless that user is the
' active one. Double-clicking a result shows its details in a message box.
Imports Microsoft.Practices.Unity
Imports Finanzmanager.PrivateTypes.[Class]
Imports System.ComponentModel
Imports Finanzmanager.Special
Imports Finanzmanager.Funktionen.Allgemeines

Namespace Finanzmanager.ViewModel.Window
Public Class Search
    Inherits Base.ViewModelBase

    ''' <summary>
    ''' Wraps the search text on both sides so Like matches anywhere in a field, e.g. "Miete"
    ''' becomes "*miete*"; characters such as ? or # typed by the user also act as Like wildcards.
    ''' </summary>
    Private Const PatternChar As String = "*"

    Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
        MyBase.New(Container, Name)
        ' The commands must exist before the view binds to Commands and AttachedCommands.
        CreateCommands()
    End Sub

    ''' <summary>
    ''' The two mode flags are kept opposite by their setters; fields mode is the default.
    ''' </summary>
    Private _SearchByCategory As Boolean = False
    Private _SearchByFields As Boolean = True
    Private _SearchResult As New ObjectModel.ObservableCollection(Of Record)

    ''' <summary>
    ''' WithEvents wires the DoWork and RunWorkerCompleted handlers below, so the search runs off
    ''' the UI thread.
    ''' </summary>
    Private WithEvents BGW As New BackgroundWorker
    Private _SearchText As String = String.Empty
    Private _Selected As Record
    Private _FoundItemsCount As String = String.Empty
    ''' <summary>
    ''' Read by the CanExecute of both Close and Search, so neither can fire while a search is
    ''' running.
    ''' </summary>
    Private _CanSearchOrClose As Boolean = True

    ''' <summary>
    ''' The SB flags choose which fields SearchInFields tests; all of them start enabled.
    ''' </summary>
    Private _SBArt As Boolean = True
    Private _SBDatum As Boolean = True
    Private _SBBetrag As Boolean = True
    Private _SBKategorie As Boolean = True
    Private _SBVerwendungszweck As Boolean = True
    Private _SBNotiz As Boolean = True

    Public Property SearchByCategory As Boolean
        Get
            Return _SearchByCategory
        End Get
        Set(value As Boolean)
            ' Setting one mode always sets the other to its negation, and change is raised for
            ' both so two bound option buttons stay in step.
            _SearchByCategory = value
            _SearchByFields = Not value
            OnPropertyChanged("SearchByFields")
            OnPropertyChanged("SearchByCategory")
        End Set
    End Property
    Public Property SearchByFields As Boolean
        Get
            Return _SearchByFields
        End Get
        Set(value As Boolean)
            _SearchByFields = value
            _SearchByCategory = Not value
            OnPropertyChanged("SearchByFields")
            OnPropertyChanged("SearchByCategory")
        End Set
    End Property
    Public ReadOnly Property KategorienListe As List(Of PrivateTypes.Class.Category)
        Get
            ' With no categories, a single localized placeholder entry is returned so the list is
            ' never empty; otherwise the shared list itself is returned.
            If ProgrammInfos.AlleKategorien.Count = 0 Then
                Return New List(Of PrivateTypes.Class.Category)({New PrivateTypes.Class.Category With {.Name = lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen")}})
            End If
            Return ProgrammInfos.AlleKategorien
        End Get
    End Property
    ''' <summary>
    ''' Raises no change notification; it is read on the worker thread while CreateResult runs.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return _SearchText
        End Get
        Set(value As String)
            _SearchText = value
        End Set
    End Property
    Public Property Selected As Record
        Get
            Return _Selected
        End Get
        Set(value As Record)
            _Selected = value
        End Set
    End Property
    Public Property SearchResult As ObjectModel.ObservableCollection(Of Record)
        Get
            Return _SearchResult
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Record))
            _SearchResult = value
            OnPropertyChanged("SearchResult")
        End Set
    End Property
    ''' <summary>
    ''' The completed handler raises the change notification after setting this text.
    ''' </summary>
    Public Property FoundItemsCount As String
        Get
            Return _FoundItemsCount
        End Get
        Set(value As String)
            _FoundItemsCount = value
        End Set
    End Property
    ''' <summary>
    ''' Private, since only the CanExecute lambdas and the search flow read or change it.
    ''' </summary>
    Private Property CanSearchOrClose As Boolean
        Get
            Return _CanSearchOrClose
        End Get
        Set(value As Boolean)
            _CanSearchOrClose = value
        End Set
    End Property

    Public Property SBArt As Boolean
        Get
            Return _SBArt
        End Get
        Set(ByVal value As Boolean)
            _SBArt = value
        End Set
    End Property

    Public Property SBDatum As Boolean
        Get
            Return _SBDatum
        End Get
        Set(ByVal value As Boolean)
            _SBDatum = value
        End Set
    End Property

    Public Property SBBetrag As Boolean
        Get
            Return _SBBetrag
        End Get
        Set(ByVal value As Boolean)
            _SBBetrag = value
        End Set
    End Property

    Public Property SBKategorie As Boolean
        Get
            Return _SBKategorie
        End Get
        Set(ByVal value As Boolean)
            _SBKategorie = value
        End Set
    End Property

    Public Property SBVerwendungszweck As Boolean
        Get
            Return _SBVerwendungszweck
        End Get
        Set(ByVal value As Boolean)
            _SBVerwendungszweck = value
        End Set
    End Property

    Public Property SBNotiz As Boolean
        Get
            Return _SBNotiz
        End Get
        Set(ByVal value As Boolean)
            _SBNotiz = value
        End Set
    End Property


    Private Sub CreateCommands()
        ' Both dictionaries are cleared and rebuilt after every search, and the change raised at
        ' the end makes the view read the new command objects.
        _Commands.Clear()
        _AttachedCommands.Clear()
        ' Close and Search share one handler, which tells them apart by the string parameter it
        ' receives.
        Dim FiredAction As Action(Of Object) = AddressOf CommandFired
        _Commands.Add("CmdClose", _
                      New PrivateTypes.Class.Command("CmdClose", _
                                        lng.GetValue("Global", "CmdClose", "Beenden"), _
                                        New RelayCommand(FiredAction, _
                                                         Function()
                                                             Return CanSearchOrClose
                                                         End Function)))
        _Commands.Add("CmdSearch", _
                      New PrivateTypes.Class.Command("CmdSearch", _
                                        lng.GetValue("Global", "CmdSearch", "Suchen"), _
                                        New RelayCommand(FiredAction, _
                                                         Function()
                                                             Return CanSearchOrClose
                                                         End Function)))

        FiredAction = AddressOf ListViewItemDoubleClick

        ' The double-click command can only execute when the last search found something.
        _AttachedCommands.Add("LvstDbl", New AttachedCommandBehavior.SimpleCommand With {.ExecuteDelegate = FiredAction,
                                                                                          .CanExecuteDelegate = Function()
                                                                                                                    Return SearchResult.Count > 0
                                                                                                                End Function})
        OnPropertyChanged("Commands")
        OnPropertyChanged("AttachedCommands")
    End Sub

    Private Sub CommandFired(ByVal CommandTag As Object)
        ' A missing parameter is ignored, and so is any tag other than the two listed.
        If IsNothing(CommandTag) Then
            Exit Sub
        End If

        Select Case CType(CommandTag, String)
            Case "CmdClose"
                CloseView = True
            Case "CmdSearch"
                ' The commands are disabled before the worker starts, and only the completed
                ' handler enables them again.
                CanSearchOrClose = False
                BGW.RunWorkerAsync()
        End Select
    End Sub

    Private Sub BGW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BGW.DoWork
        ' Runs on the worker thread; an exception thrown here reaches the completed handler as
        ' e.Error instead of a result.
        e.Result = CreateResult()
    End Sub

    Private Sub BGW_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGW.RunWorkerCompleted
        CanSearchOrClose = True
        ' Rebuilding the commands, with CanSearchOrClose already true, re-enables Close and Search
        ' in the view.
        CreateCommands()
        ' A new collection replaces the old one, so on error the list is empty and the count reads
        ' 0.
        SearchResult = New ObjectModel.ObservableCollection(Of Record)

        ' e.Result is read only when there is no error, because reading it after a failed DoWork
        ' throws.
        If Not IsNothing(e) AndAlso IsNothing(e.Error) Then
            For Each item As Record In CType(e.Result, List(Of Record))
                SearchResult.Add(item)
            Next
        ElseIf Not IsNothing(e) Then
            MsgBox(e.Error.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(CreateNewException("Function[BGW_RunWorkerCompleted]", e.Error))
        End If
        ' With the default text and three hits, this gives "Gefundene Datensätze: 3".
        FoundItemsCount = lng.GetValue("Search", "FoundItemsCount", "Gefundene Datensätze:") & " " & SearchResult.Count.ToString()

        OnPropertyChanged("SearchResult")
        OnPropertyChanged("FoundItemsCount")
    End Sub

    Private Function CreateResult() As List(Of Record)
        Dim Ergebnis As New List(Of Record)
        'Hier wird das Such Ergebnis erstellt.
        Dim CurrentUsers As List(Of User) = ProgrammInfos.ListDatabaseUser.FindAll(Function(item As User)
                                                                                       If item.HideMyData Then
                                                                                           If Not item.ID.Equals(ProgrammInfos.AktiverUser.ID) Then
                                                                                               Return False
                                                                                           End If
                                                                                       End If
                                                                                       Return True
                                                                                   End Function)
        Dim CurrentUserIDs As New List(Of Integer)

        For Each Item In CurrentUsers
            CurrentUserIDs.Add(Item.ID)
        Next

        ' Each year in the database is loaded in turn, and its matches are appended to one
        ' combined list.
        For Each Datum In ProgrammInfos.JahreInDatenbank
            Dim SearchData = IUContainer.Resolve(Of Datenbank.Content.MonatLesen).GetYearContent(Datenbank.Connection, Datum)

            For Each item In SearchData
                ' Every loaded record gets its color and translated kind before filtering, because
                ' the field search also matches the translated kind; any kind other than "Ausgabe"
                ' counts as revenue.
                If item.Art = "Ausgabe" Then
                    item.Farbe = Repository.Settings.AusgabenFarbe
                    item.ArtÜbersetzt = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
                Else
                    item.Farbe = Repository.Settings.EinnahmenFarbe
                    item.ArtÜbersetzt = lng.GetValue("Global", "RevenueItem", "Einnahme")
                End If
            Next

            If SearchByCategory Then
                For Each Item In SearchData.Where(Function(entry)
                                                      ' Category mode needs the whole category name to
                                                      ' match, ignoring case, not just a part of it.
                                                      If entry.Kategorie.ToLower = SearchText.ToLower Then
                                                          If CurrentUserIDs.Contains(entry.UserID) Then
                                                              Return True
                                                          End If
                                                      End If
                                                      Return False
                                                  End Function)
                    Ergebnis.Add(Item)
                Next
            ElseIf SearchByFields Then
                ' Fields mode uses the same user filter, applied inside SearchInFields.
                For Each Item In SearchInFields(SearchData, CurrentUserIDs)
                    Ergebnis.Add(Item)
                Next
            End If
        Next

        Return Ergebnis
    End Function

    Private Function SearchInFields(ByVal Content As List(Of Record), ByVal AllowedUsers As List(Of Integer)) As List(Of Record)
        Dim Result As New List(Of Record)

        Try

            For Each item In Content
                ' Records of users who are not allowed are skipped before any field is tested.
                If Not AllowedUsers.Contains(item.UserID) Then
                    Continue For
                End If

                ' Fields are tested in a fixed order, and the first match adds the record;
                ' Continue For and the ElseIf chain keep a record from being added twice.
                If SBArt Then
                    If MatchIt(item.Art, SearchText) OrElse MatchIt(item.ArtÜbersetzt, SearchText) Then
                        Result.Add(item)
                        Continue For
                    End If
                End If

                If SBDatum Then
                    ' The date is compared as a short date string in the current culture, so
                    ' typing part of the date as it is shown will match.
                    If MatchIt(item.Datum.ToShortDateString, SearchText) Then
                        Result.Add(item)
                        Continue For
                    End If
                End If

                If SBBetrag Then
                    ' The amount is compared through its own ToString, so the text must be written
                    ' the way that conversion formats it.
                    If MatchIt(item.Betrag.ToString, SearchText) Then
                        Result.Add(item)
                        Continue For
                    End If
                End If

                If SBKategorie AndAlso MatchIt(item.Kategorie, SearchText) Then
                    Result.Add(item)
                ElseIf SBVerwendungszweck AndAlso MatchIt(item.Verwendungszweck, SearchText) Then
                    Result.Add(item)
                ElseIf SBNotiz AndAlso MatchIt(item.Notiz, SearchText) Then
                    Result.Add(item)
                End If
            Next

        Catch ex As Exception
            ' Reported once, by the completed handler, instead of a partial result.
            Throw CreateNewException("Function[SearchInFields]", ex)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Both strings are lowercased unless IgnoreCase is false; an empty search text gives the
    ''' pattern "**", which matches every field, so an empty fields search returns every allowed
    ''' record, and a null field throws, which SearchInFields turns into a search error.
    ''' </summary>
    Private Function MatchIt(ByVal Text As String, ByVal MatchValue As String, Optional ByVal IgnoreCase As Boolean = True) As Boolean
        If IgnoreCase Then
            If Text.ToLower Like PatternChar & MatchValue.ToLower & PatternChar Then
                Return True
            End If
        Else
            If Text Like PatternChar & MatchValue & PatternChar Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub ListViewItemDoubleClick(ByVal Item As Object)
        ' Only a non-null Record is shown; any other parameter is ignored.
        If IsNothing(Item) Then
            Exit Sub
        End If

        Try
            Dim Bla As Record = TryCast(Item, Record)
            If IsNothing(Bla) Then
                Exit Sub
            End If

            ' An amount that is not numeric is shown as a currency zero, so the dialog always
            ' shows some amount.
            Dim TextToDisplay As String = lng.GetValue("Global", "ColumnDate", "Datum") & ": " & Bla.Datum.ToShortDateString & vbNewLine & _
                                          lng.GetValue("Global", "ColumnAmount", "Betrag") & ": " & If(IsNumeric(Bla.Betrag), FormatCurrency(Bla.Betrag), FormatCurrency("0")) & vbNewLine & _
                                          lng.GetValue("Global", "ColumnKind", "Art") & ": " & Bla.ArtÜbersetzt & vbNewLine & _
                                          lng.GetValue("Global", "ColumnCategory", "Kategorie") & ": " & Bla.Kategorie & vbNewLine & _
                                          lng.GetValue("Global", "ColumnPurpose", "Verwendungszweck") & ": " & Bla.Verwendungszweck & vbNewLine & _
                                          lng.GetValue("Global", "ColumnNotice", "Notiz") & ": " & Bla.Notiz

            MsgBox(TextToDisplay, MsgBoxStyle.Information)

        Catch ex As Exception
            ' The message is shown first, and the exception is then passed to the global handler,
            ' tagged with this class and method.
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(CreateNewException("Class[ViewModelSearch] Function[ListViewItemDoubleClick]", ex))
        End Try
    End Sub


End Class
End Namespace
