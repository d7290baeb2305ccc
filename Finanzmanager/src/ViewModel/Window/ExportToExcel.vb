' Exports the current user's bookings for chosen months and categories to an Excel, XML or CSV
' file, doing the work on a background worker. The constructor builds a year/month tree and a
' category tree on separate tasks. BtnOpen sets ExportFile, which enables BtnExport, and BtnExport
' starts the worker. DoWork collects the checked months and category IDs, builds one DataTable per
' month through GetBookingsPerMonth, and passes the nested year → month → table dictionary to an
' IExcel converter. Progress rises by one for each built table and for each converter
' MonthCreationSuccessful event; the completion path raises ExportSuccessful, which may open the
' file and resets Progress to -1.
Imports Caliburn.Micro
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Contracts
Imports Finanzmanager.Contracts.Export
Imports Finanzmanager.Controller.Database
Imports Finanzmanager.Controller.Database.Content
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Model
Imports Finanzmanager.ViewModel.Control
Imports System.Threading.Tasks
Imports Finanzmanager.Controller.Database.Wrapper
Imports Finanzmanager.Excel.Converter
Imports Microsoft.Win32
Imports System.IO

Namespace Finanzmanager.ViewModel.Window
    Public Class ExportToExcel
        Inherits Base.ViewModelBase


#Region "Variables"

        ''' <summary>
        ''' Runs the export off the UI thread; WithEvents binds the DoWork, ProgressChanged and
        ''' RunWorkerCompleted handlers below to this instance.
        ''' </summary>
        Private WithEvents BGW As New System.ComponentModel.BackgroundWorker

        ''' <summary>
        ''' Holds the bookings of the year being processed in GetBookingsPerMonth and is replaced
        ''' for each year.
        ''' </summary>
        Dim YearContent As New List(Of Booking)
        ''' <summary>
        ''' WithEvents lets the assignment in DoWork attach ExportProgressChanged to the converter's
        ''' MonthCreationSuccessful event automatically.
        ''' </summary>
        Private WithEvents Converter As IExcel
        Dim _TrvCategories As New ObservableCollection(Of TreeItem)

#End Region

#Region "Properties"

        ''' <summary>
        ''' -1 is the idle value, and ExportExitStatus sets it back after every run.
        ''' </summary>
        Private _Progress As Integer = -1
        Private _MaxProgress As Integer

        ''' <summary>
        ''' Placeholder node shown until CreateTrvMonths clears the collection and rebuilds it.
        ''' </summary>
        Private _TrvMonths As New System.Collections.ObjectModel.ObservableCollection(Of Control.TreeItem) From {
            New Control.TreeItem(lng.GetValue("Global", "TrvCreateListNode", "Erstelle Liste..."))
        }

        ''' <summary>
        ''' User IDs whose bookings are exported. DoWork adds the current user on every run, so
        ''' repeated runs add duplicates, which do not change the Contains filter.
        ''' </summary>
        Private Property Export4Users As New List(Of Integer)
        Private _ExportFile As String = String.Empty
        ''' <summary>
        ''' Set only when the CSV filter is chosen in BtnOpen; otherwise the previous value stays
        ''' and is still passed to the converter.
        ''' </summary>
        Private _CSVForEachYear As Boolean = False
        Private _OpenExportedFile As Boolean = False

        Public Property TrvMonths As System.Collections.ObjectModel.ObservableCollection(Of TreeItem)
            Get
                Return _TrvMonths
            End Get
            Set(value As System.Collections.ObjectModel.ObservableCollection(Of TreeItem))
                _TrvMonths = value
            End Set
        End Property

        Public Property Progress() As Integer
            Get
                Return _Progress
            End Get
            Set(value As Integer)
                _Progress = value
                Me.OnPropertyChanged("Progress")
            End Set
        End Property

        Public Property MaxProgress() As Integer
            Get
                Return _MaxProgress
            End Get
            Set(value As Integer)
                _MaxProgress = value
                Me.OnPropertyChanged("MaxProgress")
            End Set
        End Property

        ''' <summary>
        ''' The setter raises no change notification, so BtnOpen raises "ExportFile" itself after
        ''' assigning a new path.
        ''' </summary>
        Public Property ExportFile() As String
            Get
                Return Me._ExportFile
            End Get
            Set(ByVal value As String)
                Me._ExportFile = value
            End Set
        End Property

        ''' <summary>
        ''' CanExecute condition of BtnExport: true as soon as any non-blank path is set.
        ''' </summary>
        Private ReadOnly Property CanExport() As Boolean
            Get
                If String.IsNullOrWhiteSpace(Me.ExportFile) Then Return False
                Return True
            End Get
        End Property

        Private Property CSVForEachYear As Boolean
            Get
                Return Me._CSVForEachYear
            End Get
            Set(ByVal value As Boolean)
                Me._CSVForEachYear = value
            End Set
        End Property

        Public Property OpenExportedFile() As Boolean
            Get
                Return Me._OpenExportedFile
            End Get
            Set(ByVal value As Boolean)
                Me._OpenExportedFile = value
            End Set
        End Property

        Public ReadOnly Property TrvCategories As ObservableCollection(Of TreeItem)
            Get
                Return Me._TrvCategories
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Both trees are filled on thread-pool tasks, so the constructor returns before the
        ''' database queries finish; TrvMonths shows its placeholder in the meantime.
        ''' </summary>
        Public Sub New(ByVal Name As String)
            MyBase.New(Name)

            CreateCommands()

            Task.Factory.StartNew(Sub() CreateTrvMonths())
            Task.Factory.StartNew(Sub() CreateTrvCategories())
        End Sub

#End Region

#Region "Methods"

#Region "Create Lists"

        ''' <summary>
        ''' Builds root → year → month nodes. A month node is added only when MonthHasBooking is
        ''' true for the current user, and its Tag is the month number as a string ("1" to "12").
        ''' GetSelectedMonths returns these strings and GetBookingsPerMonth converts them back to
        ''' Byte. Year nodes carry no Tag.
        ''' </summary>
        Private Sub CreateTrvMonths()
            TrvMonths.Clear()
            TrvMonths.Add(New Control.TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank")) With {.IsExpanded = True})

            For Each Item As String In ProgramInfo.YearsInDatabase
                ' The If yields 1 or 0, which converts to True or False, so only the currently
                ' selected year starts expanded.
                TrvMonths(0).Children.Add(New Control.TreeItem(Item) With {.IsExpanded = If(Item = ProgramInfo.SelectedYear, 1, 0)})

                For index As Byte = 1 To 12
                    If IUContainer.Resolve(Of Bookings).MonthHasBooking(DatabaseInfo.Connection, CStr(index), Item, ProgramInfo.CurrentUser.ID) Then
                        Dim children As TreeItem = New TreeItem(GetMonthName(index)) With {.IsExpanded = False, .Tag = CStr(index)}
                        TrvMonths(0).Children.Last.Children.Add(children)
                    End If
                Next
            Next

            ' Initialisieren der Dictionary
            TrvMonths(0).Initialize()
        End Sub

        ''' <summary>
        ''' Builds two levels, top categories and their direct children, all checked at first; each
        ''' Tag is the category ID as a string, read back by GetSelectedIds.
        ''' </summary>
        Private Sub CreateTrvCategories()
            TrvCategories.Clear()

            For Each Category As Category In ProgramInfo.Categories
                TrvCategories.Add(New TreeItem(Category.Name) With {.IsChecked = True, .Tag = Category.ID.ToString, .IsExpanded = False})

                For Each Sub_Category As Category In Category.Children
                    TrvCategories.Last.Children.Add(New TreeItem(Sub_Category.Name) With {.IsChecked = True, .Tag = Sub_Category.ID.ToString})
                Next
            Next

        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' All three commands route to CommandFired, which dispatches on the tag string; only
        ''' BtnExport has a CanExecute condition.
        ''' </summary>
        Private Sub CreateCommands()
            Commands.Clear()

            Commands.Add("BtnClose", New Command("BtnClose", lng.GetValue("Global", "BtnClose", "Beenden"), New RelayCommand(AddressOf CommandFired, Nothing, False)))
            Commands.Add("BtnExport", New Command("BtnExport", lng.GetValue("ExportToExcel", "BtnExport", "Export ..."), _
                                                  New RelayCommand(AddressOf CommandFired, Function() CanExport, False)))
            Commands.Add("BtnOpen", New Command("BtnOpen", "BtnOpen", New RelayCommand(AddressOf CommandFired, Nothing, False)))
        End Sub

#End Region

#Region "Event Handling"
        Private Sub CommandFired(ByVal CommandTag As Object)
            If IsNothing(CommandTag) Then Exit Sub

            Dim Command As String = CType(CommandTag, String)

            Select Case Command
                Case "BtnClose"
                    Me.CloseView = True

                Case "BtnOpen"
                    ' The xlsx entry is offered only when the converter reports it can create
                    ' XLSX, so the filter has three entries or two.
                    Dim filter As String = If(IUContainer.Resolve(Of Excel.Converter.Main).CanCreateXLSX, "Excel - Arbeitsmappe (*.xlsx)|*.xlsx", "")
                    If Not String.IsNullOrEmpty(filter) Then filter &= "|"
                    filter &= "XML - Kalkulationstabelle (*.xml)|*.xml|CSV (Trennzeichen - getrennt) (*.csv)|*.csv"
                    Dim dialogSaveFile As SaveFileDialog = New SaveFileDialog With {.Filter = filter, .FilterIndex = 1}

                    If dialogSaveFile.ShowDialog = True Then
                        ' Each entry adds two "|"-separated parts, so half the part count is the
                        ' 1-based index of the last entry, CSV. With xlsx: 6 parts → index 3;
                        ' without: 4 parts → index 2.
                        If dialogSaveFile.FilterIndex = filter.Split("|"c).Length \ 2 Then
                            If MsgBox(lng.GetValue("ExportToExcel", "CSV4EachYear", "Soll für jedes Jahr eine separate CSV - Datei angelegt werden"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                Me.CSVForEachYear = True
                            Else
                                Me.CSVForEachYear = False
                            End If
                        End If

                        Me.ExportFile = dialogSaveFile.FileName
                        Me.OnPropertyChanged("ExportFile")
                    End If

                Case "BtnExport"
                    ' A click while a run is busy is ignored, because RunWorkerAsync throws on a
                    ' busy worker.
                    If IsNothing(BGW) Then Exit Sub
                    If BGW.IsBusy Then Exit Sub

                    BGW.WorkerReportsProgress = True
                    BGW.WorkerSupportsCancellation = True
                    BGW.RunWorkerAsync()
            End Select
        End Sub

        Private Event ExportSuccessful(ByVal Status As Boolean)

        ''' <summary>
        ''' Runs on the worker thread. Every early exit sets e.Cancel, so RunWorkerCompleted reports
        ''' failure.
        ''' </summary>
        Private Sub BGW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGW.DoWork
            Me.Export4Users.Add(ProgramInfo.CurrentUser.ID)
            Dim SelectedMonths As New Dictionary(Of String, List(Of String))

            ' Liste mit den gewählten Monaten erstellen
            For Each YearItem As Control.TreeItem In TrvMonths(0).Children
                Dim MonthList As List(Of String) = GetSelectedMonths(YearItem.Name)
                ' Years without checked months are left out, so the keys of SelectedMonths are
                ' only years that have work.
                If MonthList.Count > 0 Then SelectedMonths.Add(YearItem.Name, MonthList)
            Next

            ' Gibt es Monate, die ausgelesen werden sollen?
            If SelectedMonths.Count = 0 Then
                MsgBox(lng.GetValue("ExportToExcel", "NoMonthsSelected", "Es wurde kein Monat ausgewählt."), MsgBoxStyle.Exclamation)
                e.Cancel = True
                Exit Sub
            End If

            ' GetSelectedIds rethrows on error. The exception ends DoWork and reaches
            ' RunWorkerCompleted as e.Error.
            Dim IDs As List(Of Integer) = GetSelectedIds()
            Dim Values As New Dictionary(Of String, Dictionary(Of String, Object))

            ' Each run adds one step per non-empty month here and one per MonthCreationSuccessful
            ' event from the converter. Progress starts at -1. For one year with 3 months,
            ' MaxProgress is -1 + 3 * 2 = 5, and six steps raise Progress from -1 to 5.
            Me.MaxProgress = -1

            For Each Key As String In SelectedMonths.Keys
                Me.MaxProgress += SelectedMonths(Key).Count * 2
            Next

            ' False means GetBookingsPerMonth has already shown its error message.
            If Not GetBookingsPerMonth(SelectedMonths, Values, IDs) Then
                e.Cancel = True
                Exit Sub
            End If

            ' Months can be checked while the user and category filters leave no bookings; Values
            ' only receives years that produced at least one table.
            If Values.Count = 0 Then
                MsgBox(lng.GetValue("ExportToExcel", "NoRelevantData", "Keine den Kriterien entsprechenden Einträge gefunden."), MsgBoxStyle.Information)
                e.Cancel = True
                Exit Sub
            End If

            ' Assigning the WithEvents field hooks the progress handler before the export starts.
            Me.Converter = IUContainer.Resolve(Of IExcel)()

            If Not Me.Converter.ExportDataTable2Excel(ExportFile, Values, Me.CSVForEachYear) Then
                e.Cancel = True
                Exit Sub
            End If
        End Sub

        Private Sub BGW_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BGW.ProgressChanged
            ' Each report carries 1, so Progress counts steps toward MaxProgress rather than
            ' percentages.
            Me.Progress += e.ProgressPercentage
        End Sub

        Private Sub BGW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGW.RunWorkerCompleted
            ' Cancellation and an exception are both reported as a failed export.
            If e.Cancelled OrElse e.Error IsNot Nothing Then
                RaiseEvent ExportSuccessful(False)
            Else
                RaiseEvent ExportSuccessful(True)
            End If
        End Sub

        ''' <summary>
        ''' Triggered by ExportSuccessful from RunWorkerCompleted; Progress is reset whether or not
        ''' the export succeeded.
        ''' </summary>
        Private Sub ExportExitStatus(ByVal Status As Boolean) Handles Me.ExportSuccessful
            If Status = True Then
                If OpenExportedFile Then
                    Try
                        ' A missing file skips opening, and Progress is still reset below.
                        If Not File.Exists(ExportFile) Then Exit Try
                        Dim ProcessFileExport As Process = New Process
                        ProcessFileExport.StartInfo.FileName = ExportFile
                        ProcessFileExport.Start()
                        ' Close frees the Process object; the program that was started keeps
                        ' running.
                        ProcessFileExport.Close()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    End Try
                End If
            End If

            Me.Progress = -1
        End Sub

        ''' <summary>
        ''' Raised by the converter during ExportDataTable2Excel; each event adds one progress step.
        ''' </summary>
        Private Sub ExportProgressChanged() Handles Converter.MonthCreationSuccessful
            BGW.ReportProgress(1)
        End Sub

#End Region

#Region "functions"

        ''' <summary>
        ''' Loads each year's bookings once, then for each selected month keeps those with a
        ''' matching month, a user in Export4Users and a checked category ID. These bookings get
        ''' display values, are turned into a DataTable with localized headers and without internal
        ''' columns, and are stored under the month name. Values is filled in place; False is
        ''' returned after a message when anything throws.
        ''' </summary>
        Private Function GetBookingsPerMonth(ByVal Monate As Dictionary(Of String, List(Of String)), ByRef Values As Dictionary(Of String, Dictionary(Of String, Object)), ByVal MarkKategorien As List(Of Integer)) As Boolean
            Try
                For Each Jahr As String In Monate.Keys
                    Dim ValuesYear As New Dictionary(Of String, Object)
                    Me.YearContent = IUContainer.Resolve(Of Bookings).GetYearContent(DatabaseInfo.Connection, Jahr)

                    ' The Byte loop variable converts month strings such as "3" to 3 for the
                    ' comparison with item.Month.
                    For Each Monat As Byte In Monate(Jahr)
                        Dim Buchungen As List(Of Booking) = Me.YearContent.FindAll(Function(item As Booking) item.Month = Monat AndAlso Me.Export4Users.Contains(item.UserID) AndAlso MarkKategorien.Contains(item.CategoryID))

                        For Each Buchung As Booking In Buchungen
                            Dim KatID As Integer = Buchung.CategoryID
                            Dim Kategorie As Category = FindCategory(KatID, ProgramInfo.Categories.ToList)
                            ' If the category ID is not found, Category keeps its previous value.
                            If Not IsNothing(Kategorie) Then Buchung.Category = Kategorie.FullName

                            ' Only the exact Kind "Ausgabe" counts as expenditure; any other value
                            ' is labelled as revenue.
                            If Buchung.Kind = "Ausgabe" Then
                                Buchung.KindTranslated = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
                            Else
                                Buchung.KindTranslated = lng.GetValue("Global", "RevenueItem", "Einnahme")
                            End If

                            ' An ID of 0 or less means no account, and BankAccountName is left as
                            ' it is.
                            If Buchung.BankAccountID > 0 Then
                                Dim Account As BankAccount = ProgramInfo.BankAccounts.Find(Function(item As BankAccount) item.ID = Buchung.BankAccountID)

                                If Not IsNothing(Account) Then
                                    Buchung.BankAccountName = Account.Name
                                End If
                            End If
                        Next

                        If Not IsNothing(Buchungen) AndAlso Buchungen.Count > 0 Then
                            Dim Buchungstabelle As DataTable = Classes.Functions.Converter.Booking.ToDataTable(Buchungen)
                            Buchungstabelle.Columns.Add("Kontoname", GetType(String))
                            Buchungstabelle.Columns.Add("UniqueID", GetType(String))
                            Buchungstabelle.Columns.Add("ArtÜbersetzt", GetType(String))

                            ' Rows are matched to Buchungen by row index, which relies on
                            ' ToDataTable creating one row per booking in list order. "Art" is
                            ' overwritten with the translated kind, so the exported kind column
                            ' shows localized text.
                            For Each Row As DataRow In Buchungstabelle.Rows
                                Row("Kontoname") = Buchungen(Buchungstabelle.Rows.IndexOf(Row)).BankAccountName
                                Row("UniqueID") = Buchungen(Buchungstabelle.Rows.IndexOf(Row)).UniqueID
                                Row("ArtÜbersetzt") = Buchungen(Buchungstabelle.Rows.IndexOf(Row)).KindTranslated
                                Row("Art") = Buchungen(Buchungstabelle.Rows.IndexOf(Row)).KindTranslated
                            Next

                            ' The table is stored before the renames. Because a DataTable is a
                            ' reference, the renames and removals below still apply to the stored
                            ' table.
                            If Not IsNothing(Buchungstabelle) Then ValuesYear.Add(GetMonthName(Monat), Buchungstabelle)

                            ' The renames must follow the row loop, which addresses the columns by
                            ' their original German names.
                            Buchungstabelle.Columns("Datum").ColumnName = lng.GetValue("Global", "ColumnDate", "Datum")
                            Buchungstabelle.Columns("UniqueID").ColumnName = lng.GetValue("Global", "ColumnUniqueID", "Nr.")
                            Buchungstabelle.Columns("Kontoname").ColumnName = lng.GetValue("Global", "ColumnAccount", "Konto")
                            Buchungstabelle.Columns("Betrag").ColumnName = lng.GetValue("Global", "ColumnAmount", "Betrag")
                            Buchungstabelle.Columns("Art").ColumnName = lng.GetValue("Global", "ColumnKind", "Art")
                            Buchungstabelle.Columns("Verwendungszweck").ColumnName = lng.GetValue("Global", "ColumnPurpose", "Verwendungszweck")
                            Buchungstabelle.Columns("Kategorie").ColumnName = lng.GetValue("Global", "ColumnCategory", "Kategorie")
                            Buchungstabelle.Columns("Notiz").ColumnName = lng.GetValue("Global", "ColumnNotice", "Notiz")
                            ' Remove throws ArgumentException for a column that does not exist;
                            ' the Catch below then turns that into a failed export. ArtÜbersetzt
                            ' is only an intermediate column and is dropped here.
                            Buchungstabelle.Columns.Remove("KategorieID")
                            Buchungstabelle.Columns.Remove("UserID")
                            Buchungstabelle.Columns.Remove("UmbuchungID")
                            Buchungstabelle.Columns.Remove("isUmbuchung")
                            Buchungstabelle.Columns.Remove("DokumentID")
                            Buchungstabelle.Columns.Remove("KontoID")
                            Buchungstabelle.Columns.Remove("GegenkontoID")
                            Buchungstabelle.Columns.Remove("IDLaufendes")
                            Buchungstabelle.Columns.Remove("Monat")
                            Buchungstabelle.Columns.Remove("Typ")
                            Buchungstabelle.Columns.Remove("ArtÜbersetzt")

                            ' First of the two progress steps counted for this month.
                            Me.BGW.ReportProgress(1)
                        End If
                    Next

                    If Not IsNothing(ValuesYear) AndAlso ValuesYear.Count > 0 Then
                        Values.Add(Jahr, ValuesYear)
                    End If
                Next

                Return True
            Catch ex As Exception
                MsgBox(lng.GetValue("ExportToExcel", "ExportError", "Beim Ermitteln der Einnahmen und Ausgaben ist ein Fehler aufgetreten.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Scans the whole month tree on every call and returns the Tags of selected nodes whose
        ''' parent name equals Jahr, ignoring case. The root and year nodes have no Tag and are
        ''' skipped; on error the result is an empty list.
        ''' </summary>
        Private Function GetSelectedMonths(ByVal Jahr As String) As List(Of String)
            Try
                Dim RootNode As TreeItem = TrvMonths(0)
                If Not IsNothing(RootNode) Then
                    Dim ListSelectedDates As New List(Of String)
                    Dim SelectedNodes As List(Of TreeItem) = TreeItem.GetSelectedNodes(True, RootNode)

                    For Each SelectedNode As TreeItem In SelectedNodes
                        If Not IsNothing(SelectedNode.Tag) And Not IsNothing(SelectedNode.Parent) Then
                            If SelectedNode.Parent.Name.ToString.ToLower = Jahr.ToLower Then
                                ListSelectedDates.Add(SelectedNode.Tag.ToString())
                            End If
                        End If
                    Next

                    Return ListSelectedDates
                Else
                    Return New List(Of String)
                End If
            Catch ex As Exception
                MsgBox(lng.GetValue("ExportToExcel", "GetMonthsError", "Beim Ermitteln der markierten Monate ist ein Fehler aufgetreten.") & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
                Return New List(Of String)
            End Try
        End Function

        ''' <summary>
        ''' Recursive. A checked node's ID is added regardless of its parent, so a checked child
        ''' under an unchecked parent still counts. Each Tag string is converted with CType, for
        ''' example "12" → 12.
        ''' </summary>
        Private Function GetSelectedIds(Optional ByVal ParentNode As ObservableCollection(Of TreeItem) = Nothing) As List(Of Integer)
            Try
                Dim idList As New List(Of Integer)

                If IsNothing(ParentNode) Then ParentNode = TrvCategories

                For Each Item As TreeItem In ParentNode
                    If Item.IsChecked = True Then idList.Add(CType(Item.Tag, Integer))
                    If Item.Children.Count > 0 Then idList.AddRange(GetSelectedIds(Item.Children))
                Next

                Return idList
            Catch ex As Exception
                MsgBox(lng.GetValue("ExportToExcel", "GetSelectedIdsError", "Beim Ermitteln der markierten Kategorien ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                ' After the message the exception is rethrown wrapped, so a caller such as DoWork
                ' fails instead of exporting with an incomplete ID list.
                Throw New Exception("Function[GetSelectedIds]", ex)
            End Try
        End Function

#End Region

#End Region

    End Class
End Namespace
