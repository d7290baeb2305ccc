' Computes and draws the statistics workspace: bound option properties choose a date range, an
' interval (Jahr, Quartal, Monat), a chart type and one of three mutually exclusive modes
' (bookings, bank accounts, categories). Option changes call StartWorker, which hands an ordered
' job list to a single BackgroundWorker. DoWork rebuilds the check-box trees, reloads every year's
' bookings into DatabaseValues and runs the matching Calculate_ method, which refills ChartValues
' with one point list per series. RunWorkerCompleted then builds a new Visifire bar or line chart
' from ChartValues and publishes it through Chart. Clicking a category point fills
' StatisticClickedCategory with averages and month comparisons.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Practices.Unity
Imports System.Windows.Input
Imports Visifire.Charts
Imports Finanzmanager.Customtypes
Imports Finanzmanager.Model
Imports Finanzmanager.ViewModel.Control
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Functions.Converter

Namespace Finanzmanager.ViewModel.Usercontrols

    ''' <summary>
    ''' Derives from WorkspaceBase, from which HasFocus and OnPropertyChanged are used;
    ''' isSwitchToView is overridden at the end of the class to request the full job list.
    ''' </summary>
    Public Class Statistic
        Inherits WorkspaceBase

        ''' <summary>
        ''' Created lazily by StartWorker and reused for every run, with DoWork and
        ''' RunWorkerCompleted attached through Handles clauses; because StartWorker refuses to
        ''' start while it is busy, at most one calculation runs at a time.
        ''' </summary>
        Private WithEvents _BGW As BackgroundWorker
        ''' <summary>
        ''' Category check-box tree: top-level categories with their children below them, each
        ''' item's Tag holding the category ID as a string, which GetTrvSelectedIds parses back to
        ''' integers.
        ''' </summary>
        Private _TrvCategories As New CustomTypes.ObservableCollection(Of TreeItem)
        ''' <summary>
        ''' Bank-account check-box tree: a single root whose Tag is "0" and one child per account
        ''' tagged with the account ID; Calculate_BankAccounts drops the 0 before it selects
        ''' accounts.
        ''' </summary>
        Private _TrvBankAccounts As New CustomTypes.ObservableCollection(Of TreeItem)
        ''' <summary>
        ''' Current chart instance; each chart build creates a new Chart and replaces this one
        ''' rather than changing it in place.
        ''' </summary>
        Private _Chart As Chart
        ''' <summary>
        ''' Summary for the last clicked category point. DoWork sets it to Nothing after any
        ''' calculation outside category mode, and Repository_PropertyChanged recomputes it when the
        ''' selected month or year changes.
        ''' </summary>
        Private _StatisticClickedCategory As CategoryStatistic
        Private _SelectedChartType As String
        ''' <summary>
        ''' Start of the analysed period; together with CalculateUntil it bounds every booking that
        ''' is summed, and the two setters clamp against each other.
        ''' </summary>
        Private _CalculateFrom As Date
        Private _CalculateUntil As Date
        Private _ShowGlobalValues As Boolean
        Private _SelectedValueIntervall As String
        Private _SummarizedCategories As Boolean
        Private _ShowExpenditure As Boolean
        Private _TrvSelectAll As Boolean
        Private _IsValueLabelEnabled As Boolean
        Private _HideLabelForNullBarValues As Boolean
        Private _CalculateBankAccounts As Boolean
        Private _CalculateBookings As Boolean
        Private _CalculateCategories As Boolean
        ''' <summary>
        ''' Series name mapped to its points. In bookings mode the single key is the
        ''' SelectedChartType text, in account mode the account name, in category mode the category
        ''' FullName. Filled by the Calculate_ methods on the worker thread and read by
        ''' CreateBarChart and CreateLineChart afterwards.
        ''' </summary>
        Private _ChartValues As Dictionary(Of String, List(Of ChartValue))
        ''' <summary>
        ''' Bookings of every year in the database, loaded by ReadAllBookings and handed as the last
        ''' argument to each GetMonthContent and GetYearContent call made by the calculations.
        ''' </summary>
        Private _DatabaseValues As List(Of Booking)

#Region " Properties "

        ''' <summary>
        ''' Some calculations replace the whole dictionary through this setter instead of filling
        ''' it, so no code should hold on to an older dictionary instance.
        ''' </summary>
        Private Property ChartValues As Dictionary(Of String, List(Of ChartValue))
            Get
                Return _ChartValues
            End Get
            Set(value As Dictionary(Of String, List(Of ChartValue)))
                _ChartValues = value
            End Set
        End Property

        Private Property DatabaseValues As List(Of Booking)
            Get
                Return _DatabaseValues
            End Get
            Set(value As List(Of Booking))
                _DatabaseValues = value
            End Set
        End Property

        Private ReadOnly Property CalculateUsers As List(Of User)
            Get
                If Not ShowGlobalValues Then Return New List(Of User)(New User() {ProgramInfo.CurrentUser})
                ' With ShowGlobalValues, every program user except those other than the current
                ' user who set HideMyData. Example: current user A with HideMyData, B with
                ' HideMyData, C without: the list is A and C, because the current user's own flag
                ' is ignored.
                Return ProgramInfo.ProgramUser.ToList.FindAll(Function(user) Not (user.ID <> ProgramInfo.CurrentUser.ID AndAlso user.HideMyData))
            End Get
        End Property

#End Region

#Region " Chart Properties "

        ''' <summary>
        ''' Raising PropertyChanged with a new instance is what makes the view show the rebuilt
        ''' chart; both chart builders assign here only as their last step.
        ''' </summary>
        Public Property Chart As Chart
            Get
                Return _Chart
            End Get
            Set(ByVal value As Chart)
                _Chart = value
                OnPropertyChanged("Chart")
            End Set
        End Property

        Public ReadOnly Property TrvCategories As CustomTypes.ObservableCollection(Of TreeItem)
            Get
                Return _TrvCategories
            End Get
        End Property

        Public ReadOnly Property TrvBankAccounts As CustomTypes.ObservableCollection(Of TreeItem)
            Get
                Return _TrvBankAccounts
            End Get
        End Property

        Public Property StatisticClickedCategory As CategoryStatistic
            Get
                Return _StatisticClickedCategory
            End Get
            Set(value As CategoryStatistic)
                _StatisticClickedCategory = value
                ' Raising the change lets the view refresh the summary panel, including when the
                ' value is set to Nothing.
                OnPropertyChanged("StatisticClickedCategory")
            End Set
        End Property

#End Region

#Region " View Properties "

        ''' <summary>
        ''' Receives the pane state from the view as text and persists it: "Docked" writes False and
        ''' "AutoHide" writes True, both to the XML setting and to ProgramSetting.InitialAutoHide.
        ''' Nothing, blank text and any other value are ignored, and every exception is swallowed so
        ''' a failed write never reaches the view.
        ''' </summary>
        Public WriteOnly Property DockablePaneStateChanged() As String
            Set(value As String)
                Try
                    If IsNothing(value) Then Exit Property
                    If String.IsNullOrWhiteSpace(value.ToString) Then Exit Property

                    ' UCase on both sides makes the match case-insensitive, so "autohide" and
                    ' "AUTOHIDE" count the same.
                    Select Case UCase(value.ToString)
                        Case UCase("Docked")
                            WriteValueToXml("Finanzmanager/Settings/View/Statistic", "InitialAutoHide", "False")
                            ProgramSetting.InitialAutoHide = False
                        Case UCase("AutoHide")
                            WriteValueToXml("Finanzmanager/Settings/View/Statistic", "InitialAutoHide", "True")
                            ProgramSetting.InitialAutoHide = True
                    End Select
                Catch ex As Exception
                    'If an error occurs, do nothing
                End Try
            End Set
        End Property

#End Region

#Region " Statistic Data Properties "

        ''' <summary>
        ''' Holds a key from ChartTypes. RunWorkerCompleted draws a bar chart for "Bar", a line
        ''' chart for "Line" and nothing for any other value; Calculate_Bookings also uses the text
        ''' as its only series key.
        ''' </summary>
        Public Property SelectedChartType As String
            Get
                Return _SelectedChartType
            End Get
            Set(ByVal value As String)
                ' The equality check keeps an unchanged value from raising PropertyChanged and so
                ' from starting another calculation; the other option setters use the same guard.
                If _SelectedChartType = value Then Exit Property
                _SelectedChartType = value
                OnPropertyChanged("SelectedChartType")
            End Set
        End Property

        ''' <summary>
        ''' A new list on every read: the fixed keys "Bar" and "Line" are what the code compares,
        ''' while the second item is the display text from lng.GetValue.
        ''' </summary>
        Public ReadOnly Property ChartTypes As List(Of KeyValuePair(Of String, String))
            Get
                Dim lList As New List(Of KeyValuePair(Of String, String))
                lList.Add(New KeyValuePair(Of String, String)("Bar", lng.GetValue("Statistic", "ColumnChart", "Balken")))
                lList.Add(New KeyValuePair(Of String, String)("Line", lng.GetValue("Statistic", "LineChart", "Linen")))
                Return lList
            End Get
        End Property

        Public Property CalculateFrom As Date
            Get
                Return _CalculateFrom
            End Get
            Set(ByVal value As Date)
                If _CalculateFrom = value Then Exit Property
                ' A start later than CalculateUntil is replaced by CalculateUntil. Example: with
                ' CalculateUntil on 31 March, setting 1 May stores 31 March.
                _CalculateFrom = If(value <= CalculateUntil, value, CalculateUntil)
                OnPropertyChanged("CalculateFrom")
            End Set
        End Property

        Public Property CalculateUntil As Date
            Get
                Return _CalculateUntil
            End Get
            Set(ByVal value As Date)
                If _CalculateUntil = value Then Exit Property
                ' Mirrors CalculateFrom: an end before CalculateFrom is raised to CalculateFrom,
                ' so setting 1 January while CalculateFrom is 15 February stores 15 February.
                _CalculateUntil = If(value >= CalculateFrom, value, CalculateFrom)
                OnPropertyChanged("CalculateUntil")
            End Set
        End Property

        Public Property ShowGlobalValues As Boolean
            Get
                Return _ShowGlobalValues
            End Get
            Set(ByVal value As Boolean)
                If _ShowGlobalValues = value Then Exit Property
                ' Switches CalculateUsers between the current user alone and all users whose data
                ' may be shown.
                _ShowGlobalValues = value
                OnPropertyChanged("ShowGlobalValues")
            End Set
        End Property

        ''' <summary>
        ''' The keys "Jahr", "Quartal" and "Monat" are the literal values every calculation and both
        ''' chart builders compare SelectedValueIntervall against; the display texts come from
        ''' lng.GetValue.
        ''' </summary>
        Public ReadOnly Property ValueIntervallTypes As List(Of KeyValuePair(Of String, String))
            Get
                Dim lList As New List(Of KeyValuePair(Of String, String))
                lList.Add(New KeyValuePair(Of String, String)("Jahr", lng.GetValue("Statistic", "IntervallYear", "Jahr")))
                lList.Add(New KeyValuePair(Of String, String)("Quartal", lng.GetValue("Statistic", "IntervallQuarter", "Quartal")))
                lList.Add(New KeyValuePair(Of String, String)("Monat", lng.GetValue("Statistic", "IntervallMonth", "Monat")))
                Return lList
            End Get
        End Property

        Public Property SelectedValueIntervall As String
            Get
                Return _SelectedValueIntervall
            End Get
            Set(ByVal value As String)
                If _SelectedValueIntervall = value Then Exit Property
                ' Any value other than the three keys makes the calculations add no points and the
                ' chart builders add no X axis.
                _SelectedValueIntervall = value
                OnPropertyChanged("SelectedValueIntervall")
            End Set
        End Property

        Public Property ShowExpenditure As Boolean
            Get
                Return _ShowExpenditure
            End Get
            Set(ByVal value As Boolean)
                If _ShowExpenditure = value Then Exit Property
                ' In category mode switches the plotted value from revenue (YValue) to expenditure
                ' (Y2Value) and makes CalculateCategoryStatistic work on expenditure; in bookings
                ' mode it also decides whether null labels of the expenditure bars can be hidden.
                _ShowExpenditure = value
                OnPropertyChanged("ShowExpenditure")
            End Set
        End Property

        Public Property TrvSelectAll As Boolean
            Get
                Return _TrvSelectAll
            End Get
            Set(ByVal value As Boolean)
                If _TrvSelectAll = value Then Exit Property
                ' Statistic_PropertyChanged reacts to this by rebuilding the tree of the active
                ' mode with SelectAll_Changed, which for categories ticks or clears every item.
                _TrvSelectAll = value
                OnPropertyChanged("TrvSelectAll")
            End Set
        End Property

        Public Property IsValueLabelEnabled As Boolean
            Get
                Return _IsValueLabelEnabled
            End Get
            Set(ByVal value As Boolean)
                If _IsValueLabelEnabled = value Then Exit Property
                ' Turns the value labels of every series on or off in both chart types.
                _IsValueLabelEnabled = value
                OnPropertyChanged("IsValueLabelEnabled")
            End Set
        End Property

        Public Property HideLabelForNullBarValues As Boolean
            Get
                Return _HideLabelForNullBarValues
            End Get
            Set(ByVal value As Boolean)
                If _HideLabelForNullBarValues = value Then Exit Property
                ' Read only by CreateBarChart, and only together with IsValueLabelEnabled: then
                ' each bar's label is switched per point by its IsYValueNotNull or
                ' IsY2ValueNotNull value.
                _HideLabelForNullBarValues = value
                OnPropertyChanged("HideLabelForNullBarValues")
            End Set
        End Property

#End Region

#Region " CalculateData Options "

        Public Property CalculateBookings As Boolean
            Get
                Return _CalculateBookings
            End Get
            Set(value As Boolean)
                ' The three Calculate flags are kept mutually exclusive: setting one to True sets
                ' the other two to False through their setters, which start no worker for False,
                ' and then starts a Calculate job. There is no equality check, so setting True
                ' again recalculates, and this StartWorker call does not look at HasFocus. Setting
                ' False only stores the value.
                If value Then
                    Me.CalculateCategories = False
                    Me.CalculateBankAccounts = False
                End If

                _CalculateBookings = value
                OnPropertyChanged("CalculateBookings")
                If value = True Then StartWorker(New List(Of EWorkerJob) From {EWorkerJob.Calculate})
            End Set
        End Property

        Public Property CalculateBankAccounts As Boolean
            Get
                Return _CalculateBankAccounts
            End Get
            Set(value As Boolean)
                ' Same exclusive pattern as CalculateBookings; this flag makes DoWork run
                ' Calculate_BankAccounts.
                If value Then
                    Me.CalculateCategories = False
                    Me.CalculateBookings = False
                End If

                _CalculateBankAccounts = value
                OnPropertyChanged("CalculateBankAccounts")
                If value = True Then StartWorker(New List(Of EWorkerJob) From {EWorkerJob.Calculate})
            End Set
        End Property

        Public Property CalculateCategories As Boolean
            Get
                Return _CalculateCategories
            End Get
            Set(value As Boolean)
                ' Same exclusive pattern; this flag makes DoWork run Calculate_Categories, the
                ' only mode whose chart points react to clicks.
                If value Then
                    Me.CalculateBookings = False
                    Me.CalculateBankAccounts = False
                End If

                _CalculateCategories = value
                OnPropertyChanged("CalculateCategories")
                If value = True Then StartWorker(New List(Of EWorkerJob) From {EWorkerJob.Calculate})
            End Set
        End Property

        Public Property SummarizedCategories As Boolean
            Get
                Return _SummarizedCategories
            End Get
            Set(ByVal value As Boolean)
                ' Chooses between CalculateMajorCategories (one series per ticked top-level
                ' category including its ticked children) and CalculateSubCategories (a series per
                ' ticked category of either level); it also decides whether
                ' CalculateCategoryStatistic folds ticked children into a clicked parent.
                If _SummarizedCategories = value Then Exit Property
                _SummarizedCategories = value
                OnPropertyChanged("SummarizedCategories")
            End Set
        End Property

#End Region

#Region " GUI Eventdefined Methods "

        ''' <summary>
        ''' [WPF Method]
        ''' </summary>
        ''' <param name="sender">wpf_Control as object</param>
        ''' <param name="e">PropertyChangedEventArgs</param>
        Private Sub Statistic_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Ignored while the workspace lacks focus, so option changes made then start no
            ' calculation of their own.
            If Not HasFocus Then Exit Sub
            If IsNothing(e) Then Exit Sub

            Select Case e.PropertyName
                ' Options that only affect values or chart appearance start a Calculate job alone;
                ' the trees are left as they are.
                Case "SelectedChartType", "CalculateFrom", "CalculateUntil", "IsValueLabelEnabled", "ShowGlobalValues", _
                     "SelectedValueIntervall", "SummarizedCategories", "ShowExpenditure", "HideLabelForNullBarValues"
                    StartWorker(New List(Of EWorkerJob) From {EWorkerJob.Calculate})
                Case "TrvSelectAll"
                    ' A change of TrvSelectAll rebuilds only the tree of the active mode and then
                    ' recalculates; in bookings mode no job starts. The SelectAll_Changed
                    ' parameter is read only by the category tree builder.
                    If CalculateBankAccounts Then
                        StartWorker(New List(Of EWorkerJob) From {EWorkerJob.CreateBankAccountTreeView, EWorkerJob.Calculate}, _
                                    New List(Of EWorkerJobParam) From {EWorkerJobParam.SelectAll_Changed})
                    ElseIf CalculateCategories Then
                        StartWorker(New List(Of EWorkerJob) From {EWorkerJob.CreateCategoryTreeView, EWorkerJob.Calculate}, _
                                    New List(Of EWorkerJobParam) From {EWorkerJobParam.SelectAll_Changed})
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' [WPF Method]
        ''' </summary>
        ''' <param name="sender">wpf_Control as object</param>
        ''' <param name="e">PropertyChangedEventArgs</param>
        Private Sub Repository_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ProgramInfos.PropertyChanged
            ' Like Statistic_PropertyChanged, does nothing without focus.
            If Not HasFocus Then Exit Sub

            Select Case e.PropertyName
                Case "SelectedMonth", "SelectedYear"
                    'Rechnung anpassen, wenn ein Monat angeklickt ist und der Monat gewechselt wird.
                    If Not IsNothing(StatisticClickedCategory) Then
                        With StatisticClickedCategory
                            ' Recomputes the clicked-category summary synchronously on the calling
                            ' thread with the stored ID and name; an ID of 0 is skipped. The chart
                            ' is not rebuilt, since in this class the selected month and year only
                            ' feed the month comparisons of the summary.
                            If Not .ID = 0 Then CalculateCategoryStatistic(.ID, .Name)
                        End With
                    End If
            End Select
        End Sub

        Private Sub RepositoryUpdated() Handles _ProgramInfos.RepositoryUpdated
            If Not HasFocus Then Exit Sub
            ' Full refresh after the repository changes: both trees are rebuilt first so new or
            ' removed categories and accounts appear, bookings are reread next, and Calculate runs
            ' last so it sees the new trees and DatabaseValues.
            StartWorker(New List(Of EWorkerJob) From {EWorkerJob.CreateCategoryTreeView, EWorkerJob.CreateBankAccountTreeView, EWorkerJob.ReadAllBookings, EWorkerJob.Calculate})
        End Sub

#End Region

#Region " BackgroundWorker Methods "

        ''' <summary>
        ''' DoWork executes jobs strictly in list order, so callers put tree and booking jobs before
        ''' Calculate.
        ''' </summary>
        Private Enum EWorkerJob
            ReadAllBookings
            Calculate
            CreateCategoryTreeView
            CreateBankAccountTreeView
        End Enum

        ''' <summary>
        ''' Optional flags passed alongside the jobs; SelectAll_Changed tells
        ''' CreateCategoriesTreeView to ignore the previous ticks.
        ''' </summary>
        Private Enum EWorkerJobParam
            SelectAll_Changed
        End Enum

        Private Sub BGW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _BGW.DoWork
            Try
                ' Runs on a worker thread; the pause delays the start by 100 ms before any job
                ' reads shared state. e.Result starts as a list of tokens that RunWorkerCompleted
                ' later turns into UI work.
                Threading.Thread.Sleep(100)
                e.Result = New List(Of String)

                ' e.Argument must be the two-element List(Of Object) built by StartWorker: index 0
                ' the job list, index 1 the parameter list. Any other shape fails these casts and
                ' ends in the catch block.
                Dim lJobs As List(Of EWorkerJob) = DirectCast(DirectCast(e.Argument, List(Of Object))(0), List(Of EWorkerJob))
                Dim lJobParams As List(Of EWorkerJobParam) = DirectCast(DirectCast(e.Argument, List(Of Object))(1), List(Of EWorkerJobParam))

                For Each lJob In lJobs
                    Select Case lJob
                        Case EWorkerJob.CreateCategoryTreeView
                            ' Only the category tree uses the parameter; with it set,
                            ' CreateCategoriesTreeView ticks items from TrvSelectAll alone.
                            Dim lCategoryTreeRebuild As Boolean = lJobParams.Contains(EWorkerJobParam.SelectAll_Changed)
                            CreateCategoriesTreeView(lCategoryTreeRebuild)
                        Case EWorkerJob.CreateBankAccountTreeView
                            CreateBankAccountTreeView()
                        Case EWorkerJob.ReadAllBookings
                            ReadAllBookings()
                        Case EWorkerJob.Calculate
                            Dim lCaluation As Boolean = True

                            ' Select Case on True runs the first Case whose flag is True, in the
                            ' order accounts, bookings, categories. If no flag is True, no
                            ' Calculate_ method runs and the chart is drawn from whatever
                            ' ChartValues already holds.
                            Select Case lCaluation
                                Case CalculateBankAccounts
                                    Calculate_BankAccounts()
                                Case CalculateBookings
                                    Calculate_Bookings()
                                Case CalculateCategories
                                    Calculate_Categories()
                            End Select

                            ' Leaving category mode clears the summary of the last clicked
                            ' category.
                            If Not CalculateCategories Then StatisticClickedCategory = Nothing
                            ' Chart creation builds WPF objects, so it is only requested here and
                            ' done in RunWorkerCompleted; every Calculate job adds one token, so
                            ' two Calculate jobs in one run would draw twice.
                            DirectCast(e.Result, List(Of String)).Add("CreateChart")
                    End Select
                Next

            Catch ex As Exception
                MsgBox(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten.") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten."), ex))
                ' Setting Cancel makes RunWorkerCompleted see Cancelled and return before it reads
                ' Result, so no chart is drawn from partial values.
                e.Cancel = True
                e.Result = False
            End Try
        End Sub

        ''' <summary>
        ''' Reads the tokens collected by DoWork, comparing them case-insensitively, and builds the
        ''' chart type named by SelectedChartType.
        ''' </summary>
        Private Sub BGW_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _BGW.RunWorkerCompleted
            Try
                ' For a cancelled run the BackgroundWorker throws on reading Result, so this exit
                ' must stay first.
                If e.Cancelled Then Exit Sub
                For Each item In DirectCast(e.Result, List(Of String))

                    Select Case LCase(item)
                        Case LCase("CreateChart")
                            Select Case SelectedChartType
                                Case "Bar"
                                    CreateBarChart()
                                Case "Line"
                                    CreateLineChart()
                            End Select
                    End Select
                Next
            Catch ex As Exception
                MsgBox(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten.") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException(lng.GetValue("Statistic", "BGWError", "Leider ist beim Berechnen der Werte ein Fehler aufgetreten."), ex))
            End Try

        End Sub

        ''' <summary>
        ''' Gathers the bookings of each year in ProgramInfo.YearsInDatabase, resolving the bookings
        ''' controller from IUContainer once per year. Because DatabaseValues is assigned only after
        ''' the loop, an exception part-way leaves the previous list in place; with no years the
        ''' result is an empty list.
        ''' </summary>
        Private Sub ReadAllBookings()
            Try
                ' DatabaseValues is filled into a new list that then replaces the old one, and the
                ' later month and year queries receive this list.
                Dim lBookings As New List(Of Booking)
                For Each lYear In ProgramInfo.YearsInDatabase
                    lBookings.AddRange(IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetYearContent(DatabaseInfo.Connection, lYear))
                Next
                DatabaseValues = lBookings
            Catch ex As Exception
                ' Re-thrown wrapped with the method name, so the catch in DoWork reports where the
                ' failure happened.
                Throw CreateNewException("Sub [ReadAllBookings]", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Creates the worker on first use. A request arriving while a run is busy is dropped, not
        ''' queued, so a change made during a calculation only shows after the next trigger.
        ''' </summary>
        Private Sub StartWorker(ByVal Jobs As List(Of EWorkerJob), Optional ByVal JobParam As List(Of EWorkerJobParam) = Nothing)
            If IsNothing(_BGW) Then
                _BGW = New BackgroundWorker
                With _BGW
                    .WorkerSupportsCancellation = True
                    .WorkerReportsProgress = True
                End With
            End If
            If _BGW.IsBusy Then Exit Sub
            ' A missing parameter list becomes an empty one so DoWork can call Contains on it
            ' without a null test.
            If IsNothing(JobParam) Then JobParam = New List(Of EWorkerJobParam)

            ' Jobs and parameters travel as a two-element List(Of Object), the shape DoWork
            ' unpacks by index.
            _BGW.RunWorkerAsync(New List(Of Object) From {Jobs, JobParam})
        End Sub

#End Region

#Region " Statistic Methods - Charts "

        ''' <summary>
        ''' Erstellt ein Visifire-Balkendiagramm.
        ''' </summary>
        Private Sub CreateBarChart()
            Try
                ' Builds a new Visifire column chart with one DataSeries per ChartValues key,
                ' bound to that key's ChartValue list through DataMappings, and publishes it
                ' through Chart only after every series has been added.
                Dim lChart As New Chart()
                With lChart
                    .Watermark = True
                    .WatermarkHref = "http://www.sybetro.example"
                    .WatermarkText = "by SybeTro"
                    .Titles.Add(New Title With {.Text = ""})
                    .ToolBarEnabled = False
                    .ZoomingEnabled = True
                    .Margin = New Thickness(10)
                    .BorderThickness = New Thickness(0)
                    .SmartLabelEnabled = True
                    .ShadowEnabled = False
                    .CornerRadius = New CornerRadius(2)
                    .Effect = New System.Windows.Media.Effects.DropShadowEffect() With {.BlurRadius = 10, .ShadowDepth = 3, .Color = HexCodeToColor.FromHTML("#A8A8A6")}
                    .View3D = False
                    .Theme = "Theme2"
                    .AnimationEnabled = ProgramSetting.AnimateCharts
                    .AnimatedUpdate = True

                    'Set Axe for YValue
                    .AxesY.Add(New Axis With {.AxisType = AxisTypes.Primary, .Suffix = CurrencySigns, .Title = "", .Grids = New ChartGridCollection From {New ChartGrid With {.InterlacedColor = New SolidColorBrush(HexCodeToColor.FromHTML("#f5f9fa"))}}})
                    'Set Axe for XValue

                    Select Case SelectedValueIntervall
                        ' X axis by interval: years as dates formatted "yyyy", months as dates
                        ' formatted "MMM yyyy", quarters as plain numbers because MergeToQuater
                        ' gives quarter points integer XValues and their text arrives through the
                        ' AxisXLabel mapping. Any other interval adds no X axis.
                        Case "Jahr"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Years, .Interval = 1, .ValueFormatString = "yyyy"})
                        Case "Monat"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Months, .Interval = 1, .ValueFormatString = "MMM yyyy"})
                        Case "Quartal"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Number, .Interval = 1})
                    End Select

                    ' Each key becomes one column series; in bookings mode the single key gets a
                    ' second, expenditure series further down.
                    For Each lCategoryName In ChartValues.Keys
                        'Kategorie Laden und Anzeigen
                        Dim lCategorySeries As DataSeries = New DataSeries() With {.RenderAs = RenderAs.Column}
                        With lCategorySeries
                            .DataSource = ChartValues(lCategoryName)
                            .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
                            ' DataMappings copy ChartValue properties (Path) onto DataPoint
                            ' members. Tag and Name are carried so CategoryChartItemClicked can
                            ' read the category ID and name from a clicked point.
                            .DataMappings.Add(New DataMapping() With {.MemberName = "XValue", .Path = "XValue"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "Tag", .Path = "Tag"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "Name", .Path = "Name"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "YLabelText"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "YValue"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText"})

                            ' With hidden null labels, LabelEnabled is set per point from
                            ' IsYValueNotNull, next to the series-wide LabelEnabled set below.
                            If HideLabelForNullBarValues AndAlso IsValueLabelEnabled = True Then .DataMappings.Add(New DataMapping() With {.MemberName = "LabelEnabled", .Path = "IsYValueNotNull"})

                            .LabelEnabled = IsValueLabelEnabled
                            .ShowInLegend = True
                            ' For quarters the numeric XValue is shown with the text MergeToQuater
                            ' put in AxisXLabel, such as "2/2021".
                            If SelectedValueIntervall = "Quartal" Then .DataMappings.Add(New DataMapping() With {.MemberName = "AxisXLabel", .Path = "AxisXLabel"})
                            ' Select Case True picks the first mode flag that is True, in the same
                            ' order DoWork uses.
                            Select Case True
                                Case CalculateBankAccounts
                                    ' One series per selected account; a legend entry naming the
                                    ' account is shown only when there is more than one series.
                                    If ChartValues.Keys.Count > 1 Then
                                        .LegendText = lCategoryName
                                        .ShowInLegend = True
                                    Else
                                        .ShowInLegend = False
                                    End If

                                Case CalculateBookings
                                    ' In bookings mode this first series is revenue (YValue) in
                                    ' green; the expenditure series is added after it.
                                    .Color = New SolidColorBrush(System.Windows.Media.Colors.LimeGreen)
                                    .LegendText = lng.GetValue("Global", "LableRevenue", "Einnahmen")

                                Case CalculateCategories
                                    'Event hinzufügen, welcher aufgerufen wird, wenn eine Serie geklickt wird...
                                    If ShowExpenditure = True Then
                                        ' For expenditure the revenue mappings are removed and
                                        ' re-added pointing at the Y2 properties. ToList takes a
                                        ' copy so removal does not change the collection being
                                        ' enumerated; LabelEnabled is removed too and only
                                        ' re-added, from IsY2ValueNotNull, under the same label
                                        ' condition.
                                        For Each lMapping In .DataMappings.ToList.FindAll(Function(m) m.MemberName = "YValue" OrElse m.MemberName = "ToolTipText" OrElse m.MemberName = "LabelText" OrElse m.MemberName = "LabelEnabled")
                                            .DataMappings.Remove(lMapping)
                                        Next
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "Y2Value"})
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText2"})
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "Y2LabelText"})

                                        If HideLabelForNullBarValues AndAlso IsValueLabelEnabled = True Then .DataMappings.Add(New DataMapping() With {.MemberName = "LabelEnabled", .Path = "IsY2ValueNotNull"})
                                    End If
                                    .ShowInLegend = False
                                    ' Category series show no legend. The click handler is
                                    ' attached to each series on every build and acts only when
                                    ' its sender is a DataPoint.
                                    AddHandler .MouseLeftButtonUp, AddressOf CategoryChartItemClicked

                            End Select

                        End With
                        lChart.Series.Add(lCategorySeries)

                        ' Bookings mode adds a second, red series over the same ChartValue list
                        ' that plots Y2Value, the summed non-revenue bookings.
                        If CalculateBookings Then
                            'Ausgaben Datenreihe
                            lCategorySeries = New DataSeries() With {.RenderAs = RenderAs.Column}
                            With lCategorySeries
                                .DataSource = ChartValues(lCategoryName)
                                .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
                                .DataMappings.Add(New DataMapping() With {.MemberName = "XValue", .Path = "XValue"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "Y2Value"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText2"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "Tag", .Path = "Tag"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "Name", .Path = "Name"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "Y2LabelText"})


                                ' Here the null-label mapping also needs ShowExpenditure; without
                                ' it the expenditure bars keep the series-wide LabelEnabled.
                                If HideLabelForNullBarValues AndAlso ShowExpenditure AndAlso IsValueLabelEnabled = True Then .DataMappings.Add(New DataMapping() With {.MemberName = "LabelEnabled", .Path = "IsY2ValueNotNull"})

                                .LabelEnabled = IsValueLabelEnabled
                                .ShowInLegend = True
                                .Color = New SolidColorBrush(System.Windows.Media.Colors.IndianRed)
                                .LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben")
                            End With
                            lChart.Series.Add(lCategorySeries)
                        End If
                    Next
                End With

                'Re-Draw Chart...
                Chart = lChart

            Catch ex As Exception
                ' The message is shown and reported; Chart keeps the previous chart because the
                ' assignment is the last step of the Try block.
                MsgBox(lng.GetValue("Statistic", "CreateChartError", "Beim Erstellen des Diagrammes ist ein Fehler aufgetreten.") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Sub [CreateBarChart]", ex))
            End Try
        End Sub

        ''' <summary>
        ''' Erstellt ein Visifire-Liniendiagramm.
        ''' </summary>
        Private Sub CreateLineChart()
            Try
                ' Same structure as CreateBarChart with line series, plus IndicatorEnabled,
                ' shadows on, smart labels off, no theme and a fixed Y value format.
                ' HideLabelForNullBarValues is not applied to line series.
                Dim lChart As New Chart()
                With lChart
                    .IndicatorEnabled = True
                    .Watermark = True
                    .WatermarkHref = "http://www.sybetro.example"
                    .WatermarkText = "by SybeTro"
                    .Margin = New Thickness(10)
                    .BorderThickness = New Thickness(0)
                    .SmartLabelEnabled = False
                    .ZoomingEnabled = True
                    .ShadowEnabled = True
                    .AnimationEnabled = ProgramSetting.AnimateCharts
                    .AnimatedUpdate = True

                    'Set Axe for YValue
                    .AxesY.Add(New Axis With {.AxisType = AxisTypes.Primary, .Suffix = CurrencySigns, .Title = "", .Grids = New ChartGridCollection From {New ChartGrid With {.InterlacedColor = New SolidColorBrush(HexCodeToColor.FromHTML("#f5f9fa"))}}})
                    'Set Axe for XValue
                    Select Case SelectedValueIntervall
                        Case "Jahr"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Years, .Interval = 1, .ValueFormatString = "yyyy"})
                        Case "Monat"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Months, .Interval = 1, .ValueFormatString = "MMM yyyy"})
                        Case "Quartal"
                            .AxesX.Add(New Axis With {.IntervalType = IntervalTypes.Number, .Interval = 1})
                    End Select


                    For Each lCategoryName In ChartValues.Keys
                        'Kategorie Laden und Anzeigen
                        Dim lCategorySeries As DataSeries = New DataSeries() With {.RenderAs = RenderAs.Line}
                        With lCategorySeries
                            .DataSource = ChartValues(lCategoryName)
                            ' Formats Y values with two decimals followed by the currency sign, so
                            ' 1234.5 reads 1234.50 plus CurrencySigns.
                            .YValueFormatString = "#0.00" & CurrencySigns
                            .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
                            .DataMappings.Add(New DataMapping() With {.MemberName = "XValue", .Path = "XValue"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "Tag", .Path = "Tag"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "Name", .Path = "Name"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "YLabelText"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "YValue"})
                            .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText"})
                            .LabelEnabled = IsValueLabelEnabled
                            .ShowInLegend = True

                            If SelectedValueIntervall = "Quartal" Then .DataMappings.Add(New DataMapping() With {.MemberName = "AxisXLabel", .Path = "AxisXLabel"})
                            Select Case True
                                Case CalculateBankAccounts
                                    ' As in the bar chart, an account legend appears only for two
                                    ' or more account series.
                                    If ChartValues.Keys.Count > 1 Then
                                        .LegendText = lCategoryName
                                        .ShowInLegend = True
                                    Else
                                        .ShowInLegend = False
                                    End If

                                Case CalculateBookings
                                    .Color = New SolidColorBrush(System.Windows.Media.Colors.LimeGreen)
                                    .LegendText = lng.GetValue("Global", "LableRevenue", "Einnahmen")

                                Case CalculateCategories
                                    'Event hinzufügen, welcher aufgerufen wird, wenn eine Serie geklickt wird...
                                    If ShowExpenditure = True Then
                                        ' Only three mappings are swapped here because line series
                                        ' never receive a LabelEnabled mapping.
                                        For Each lMapping In .DataMappings.ToList.FindAll(Function(m) m.MemberName = "YValue" OrElse m.MemberName = "ToolTipText" OrElse m.MemberName = "LabelText")
                                            .DataMappings.Remove(lMapping)
                                        Next
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "Y2Value"})
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText2"})
                                        .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "Y2LabelText"})
                                    End If
                                    .ShowInLegend = False
                                    AddHandler .MouseLeftButtonUp, AddressOf CategoryChartItemClicked

                            End Select
                        End With
                        lChart.Series.Add(lCategorySeries)

                        ' Second, red expenditure line over the same list, plotting Y2Value, as in
                        ' the bar chart.
                        If CalculateBookings Then
                            'Ausgaben Datenreihe
                            lCategorySeries = New DataSeries() With {.RenderAs = RenderAs.Line}
                            With lCategorySeries
                                .DataSource = ChartValues(lCategoryName)
                                .YValueFormatString = "#0.00" & CurrencySigns
                                .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
                                .DataMappings.Add(New DataMapping() With {.MemberName = "XValue", .Path = "XValue"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "YValue", .Path = "Y2Value"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "ToolTipText", .Path = "ToolTipText2"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "Tag", .Path = "Tag"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "Name", .Path = "Name"})
                                .DataMappings.Add(New DataMapping() With {.MemberName = "LabelText", .Path = "Y2LabelText"})
                                .LabelEnabled = IsValueLabelEnabled
                                .ShowInLegend = True
                                .Color = New SolidColorBrush(System.Windows.Media.Colors.IndianRed)
                                .LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben")
                            End With
                            lChart.Series.Add(lCategorySeries)
                        End If
                    Next
                End With

                'Re-Draw Chart...
                Chart = lChart

            Catch ex As Exception
                MsgBox(lng.GetValue("Statistic", "CreateChartError", "Beim Erstellen des Diagrammes ist ein Fehler aufgetreten.") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Sub [CreateLineChart]", ex))
            End Try
        End Sub

        ''' <summary>
        ''' Berechnet alle Daten, um diese danach in SatiCharts anzeigen zu können ohne das Diagramm zu erstellen.
        ''' </summary>
        Private Sub Calculate_Bookings()
            ' Sums the bookings of the users in CalculateUsers into one series keyed by
            ' SelectedChartType: revenue into YValue, all other kinds into Y2Value, offset
            ' bookings skipped. Years are walked from the last entry of YearsInDatabase to the
            ' first, so points are appended in that order.
            Try
                ChartValues.Clear()
                ' Clearing and re-creating the single key means the key exists even when there are
                ' no years and the method exits early.
                ChartValues.Add(SelectedChartType, New List(Of ChartValue))

                'Now calculate...
                If ProgramInfo.YearsInDatabase.Count <= 0 Then Exit Sub
                For i = ProgramInfo.YearsInDatabase.Count - 1 To 0 Step -1
                    Dim lSeriesName As String = ProgramInfo.YearsInDatabase(i)
                    Dim lList As New List(Of ChartValue)

                    ' Whole years outside the year span of CalculateFrom to CalculateUntil are
                    ' skipped; IsMonthOk and the per-booking date test narrow the rest.
                    If CInt(lSeriesName) < CalculateFrom.Year OrElse CInt(lSeriesName) > CalculateUntil.Year Then
                        '-> Das Jahr ist nicht in der Auswahl...
                    Else
                        Select Case SelectedValueIntervall
                            Case "Monat", "Quartal"
                                ' Quarters are computed month by month first and merged into
                                ' quarter points after the month loop.
                                For MonthIndex As Byte = 1 To 12
                                    'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
                                    If Not IsMonthOk(MonthIndex, lSeriesName) Then Continue For
                                    Dim lCategoryName As String = GetShortMonthName(MonthIndex) & " " & lSeriesName

                                    ' Each monthly point is dated the first of its month, which
                                    ' becomes its X position on the date axes.
                                    Dim lAddChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lSeriesName), MonthIndex, 1), .XValue = New Date(CInt(lSeriesName), MonthIndex, 1), .X2Value = New Date(CInt(lSeriesName), MonthIndex, 1)}
                                    With lAddChartValue
                                        Dim lMonthBookingsList As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, lSeriesName, MonthIndex, CalculateUsers, DatabaseValues)
                                        For Each lBooking In lMonthBookingsList
                                            ' The exact date test trims partial months at both
                                            ' ends: with CalculateFrom on 15 March, March passes
                                            ' IsMonthOk but a booking on 10 March is still
                                            ' skipped.
                                            If lBooking.Date > CalculateUntil OrElse lBooking.Date < CalculateFrom Then Continue For
                                            If lBooking.IsOffsetBooking Then Continue For
                                            ' Only the Kind "Einnahmen" counts as revenue; every
                                            ' other kind is added to Y2Value.
                                            If lBooking.Kind = "Einnahmen" Then
                                                .YValue += lBooking.Amount
                                            Else
                                                .Y2Value += lBooking.Amount
                                            End If
                                        Next
                                        .ToolTipText = lng.GetValue("Global", "LableRevenue", "Einnahmen") & ", " & FormatCurrency(.YValue)
                                        .ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") & ", " & FormatCurrency(.Y2Value)
                                    End With
                                    lList.Add(lAddChartValue)
                                Next
                            ' Yearly mode gives one point per year dated 1 January, holding that
                            ' year's sums within the date range.
                            Case "Jahr"
                                Dim lYearBookingsList As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetYearContent(DatabaseInfo.Connection, lSeriesName, CalculateUsers, DatabaseValues)
                                Dim lAddChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lSeriesName), 1, 1), .XValue = New Date(CInt(lSeriesName), 1, 1), .X2Value = New Date(CInt(lSeriesName), 1, 1)}
                                With lAddChartValue
                                    For Each lBooking In lYearBookingsList
                                        If lBooking.Date > CalculateUntil OrElse lBooking.Date < CalculateFrom Then Continue For
                                        If lBooking.IsOffsetBooking Then Continue For
                                        If lBooking.Kind = "Einnahmen" Then
                                            .YValue += lBooking.Amount
                                        Else
                                            .Y2Value += lBooking.Amount
                                        End If
                                    Next
                                    .ToolTipText = lng.GetValue("Global", "LableRevenue", "Einnahmen") & ", " & FormatCurrency(.YValue)
                                    .ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") & ", " & FormatCurrency(.Y2Value)
                                End With
                                lList.Add(lAddChartValue)
                        End Select

                        ' Each year's months are merged into quarter points numbered after those
                        ' already in the series: the start is the last point's XValue, or 1 when
                        ' the series is empty, which MergeToQuater treats as 0. Example: the first
                        ' year gives XValues 1 to 4; with 4 as its last, the next year gives 5 to
                        ' 8.
                        If SelectedValueIntervall = "Quartal" Then
                            'Werte für ein Quartal zusammenfassen...
                            Dim lGlobalXvalue As Integer = If(ChartValues(SelectedChartType).Count = 0, 1, CInt(ChartValues(SelectedChartType).Last.XValue))
                            Dim lDifference As TimeSpan = CalculateUntil - CalculateFrom
                            ' Ranges longer than 365 days get the short label form, such as
                            ' "2/2021", instead of the long quarter text.
                            Dim lLabelShort As Boolean = If(lDifference.TotalDays > 365, True, False)
                            ' MergeToQuater takes and returns a dictionary, so the year's list is
                            ' wrapped under its year as key and the merged list is taken back by
                            ' the same key.
                            ChartValues(SelectedChartType).AddRange(MergeToQuater(New Dictionary(Of String, List(Of ChartValue)) From {{lSeriesName, lList}}, lGlobalXvalue, lLabelShort)(lSeriesName))

                            'Tooltips für die Quartale neu setzen...
                            For Each lV In ChartValues(SelectedChartType)
                                ' Tooltips of all points are rewritten with revenue and
                                ' expenditure captions, replacing MergeToQuater's Name-based text,
                                ' since the points built here set no Name.
                                lV.ToolTipText = lng.GetValue("Global", "LableRevenue", "Einnahmen") & ", " & FormatCurrency(lV.YValue)
                                lV.ToolTipText2 = lng.GetValue("Global", "LabelExpenditure", "Ausgaben") & ", " & FormatCurrency(lV.Y2Value)
                            Next
                        Else
                            ChartValues(SelectedChartType).AddRange(lList)
                        End If
                    End If
                Next

            Catch ex As Exception
                Throw CreateNewException("Sub [Calculate_Bookings]", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Plots stored account balances from ProgramInfo.BankAccountBalances, not booking sums,
        ''' one series per account name. Accounts come from the ticked items of TrvBankAccounts
        ''' minus the root's 0; with none ticked, or no years, ChartValues stays empty.
        ''' </summary>
        Private Sub Calculate_BankAccounts()
            Try
                ChartValues.Clear()
                ' Quarter offset for MergeToQuater: starts at 0 and grows by 4 for each year
                ' merged, so consecutive years get XValues 1 to 4, 5 to 8 and so on.
                Dim lXStepIndex As Integer = 0

                'Merken, welche Konten ausgewählt sind.
                Dim lSelectedAccounts As List(Of Integer) = GetTrvSelectedIds(TrvBankAccounts).FindAll(Function(lSelectedAccount As Integer) lSelectedAccount <> 0)
                Dim lBankAccountsList As New List(Of Model.BankAccount)
                ' Each selected account is copied into a new BankAccount before use.
                ProgramInfo.BankAccounts.ForEach(Sub(lBankAccount) If lSelectedAccounts.Contains(lBankAccount.ID) Then lBankAccountsList.Add(New Model.BankAccount(lBankAccount)))
                If lBankAccountsList.Count <= 0 Then Exit Sub

                If ProgramInfo.YearsInDatabase.Count <= 0 Then Exit Sub
                For i = ProgramInfo.YearsInDatabase.Count - 1 To 0 Step -1
                    Dim lYear As String = ProgramInfo.YearsInDatabase(i)
                    Dim lBankAccountValues As New Dictionary(Of String, List(Of ChartValue))

                    If CInt(lYear) < CalculateFrom.Year OrElse CInt(lYear) > CalculateUntil.Year Then
                        '-> Das Jahr ist nicht in der Auswahl...
                    Else
                        Select Case SelectedValueIntervall
                            ' Monthly mode: for each account and each month in range a point
                            ' carrying that month's balance, or 0 when no balance is stored.
                            ' Series are keyed by account name, so two accounts with the same name
                            ' share one series.
                            Case "Monat"
                                For Each lBankAccount In lBankAccountsList
                                    For MonthIndex As Byte = 1 To 12
                                        'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
                                        If Not IsMonthOk(MonthIndex, lYear) Then Continue For

                                        Dim lCategoryName As String = GetShortMonthName(MonthIndex) & " " & lYear
                                        Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), MonthIndex, 1), .XValue = New Date(CInt(lYear), MonthIndex, 1), .X2Value = New Date(CInt(lYear), MonthIndex, 1), .Name = lBankAccount.Name, .Tag = lBankAccount.ID}
                                        With lChartValue
                                            ' The same Find runs twice: once to test for a stored
                                            ' balance and once to read it.
                                            .YValue = If(ProgramInfo.BankAccountBalances.Find(Function(lAccountBalance) lAccountBalance.BankAccountID = lBankAccount.ID AndAlso lAccountBalance.Month = MonthIndex AndAlso lAccountBalance.Year = CInt(lYear)) IsNot Nothing, ProgramInfo.BankAccountBalances.Find(Function(lAccountBalance) lAccountBalance.BankAccountID = lBankAccount.ID AndAlso lAccountBalance.Month = MonthIndex AndAlso lAccountBalance.Year = CInt(lYear)).Balance, 0)
                                            .ToolTipText = lBankAccount.Name & ", " & FormatCurrency(.YValue)
                                            If Not lBankAccountValues.ContainsKey(.Name) Then lBankAccountValues.Add(.Name, New List(Of ChartValue))
                                            lBankAccountValues(.Name).Add(lChartValue)
                                        End With
                                    Next
                                Next
                                'Hier ankommen, wenn für ein Jahr für alle Monate berechnet wurde.
                                lBankAccountValues.Keys.ToList.ForEach(Sub(BankAccountName As String)
                                                                           'Nun das Dictionary zu den bestehenden Keys in ValuesDictinory kopieren.
                                                                           If Not ChartValues.ContainsKey(BankAccountName) Then ChartValues.Add(BankAccountName, New List(Of ChartValue))
                                                                           ' The year's points are appended to the series built
                                                                           ' for earlier years, creating the key on first use.
                                                                           ChartValues(BankAccountName).AddRange(lBankAccountValues(BankAccountName))
                                                                       End Sub)

                            ' Quarter mode first turns balances into monthly amounts that
                            ' MergeToQuater can add up. The first month of a quarter (month Mod 3
                            ' = 1), or any month while the reference is 0 or less, stores its full
                            ' balance and becomes the new reference; later months store balance
                            ' minus reference. Example: January 100, February 120, March 150 give
                            ' 100, 20 and 50, merged into 170.
                            Case "Quartal"
                                For Each lBankAccount In lBankAccountsList
                                    ' Reset for each account, so one account's reference is not
                                    ' used for the next.
                                    Dim lMonthValue As Decimal = 0
                                    For MonthIndex As Byte = 1 To 12
                                        Dim lBalance As CustomTypes.BankAccountBalance = ProgramInfo.BankAccountBalances.Find(Function(lAccountBalance) lAccountBalance.BankAccountID = lBankAccount.ID AndAlso lAccountBalance.Month = MonthIndex AndAlso lAccountBalance.Year = CInt(lYear))
                                        Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), MonthIndex, 1), .XValue = New Date(CInt(lYear), MonthIndex, 1), .X2Value = New Date(CInt(lYear), MonthIndex, 1), .Name = lBankAccount.Name, .Tag = lBankAccount.ID}
                                        With lChartValue
                                            ' Months without a stored balance leave YValue and the
                                            ' reference untouched but are still added when in
                                            ' range.
                                            If Not IsNothing(lBalance) Then
                                                If lMonthValue <= 0 OrElse MonthIndex Mod 3 = 1 Then
                                                    lMonthValue = lBalance.Balance
                                                    .YValue = lMonthValue
                                                Else
                                                    .YValue = lBalance.Balance - lMonthValue
                                                End If
                                                .ToolTipText = lBankAccount.Name & ", " & FormatCurrency(.YValue)
                                            End If
                                            ' The range test comes after the reference update, so
                                            ' months before CalculateFrom still set the reference
                                            ' for later months of the same quarter.
                                            If IsMonthOk(MonthIndex, lYear) Then
                                                If Not lBankAccountValues.ContainsKey(.Name) Then lBankAccountValues.Add(.Name, New List(Of ChartValue))
                                                lBankAccountValues(.Name).Add(lChartValue)
                                            End If
                                        End With
                                    Next
                                    'Hier ankommen, wenn für ein Jahr für alle Monate berechnet wurde.
                                Next

                                Dim lMergePerYear As New Dictionary(Of String, List(Of ChartValue))
                                Dim lDifference As TimeSpan = CalculateUntil - CalculateFrom
                                Dim lLabelShort As Boolean = If(lDifference.TotalDays > 365, True, False)
                                For Each lChartValueEntry In lBankAccountValues.Keys
                                    lMergePerYear.Add(lChartValueEntry, New List(Of ChartValue))
                                    ' Each account's year is merged separately with the shared
                                    ' offset, so all accounts get the same quarter numbers for
                                    ' that year.
                                    lMergePerYear(lChartValueEntry).AddRange(MergeToQuater(New Dictionary(Of String, List(Of ChartValue)) From {{lChartValueEntry, lBankAccountValues(lChartValueEntry)}}, lXStepIndex, lLabelShort)(lChartValueEntry))
                                Next

                                'Nun das Dictionary "lMeargePerYear" zu den bestehenden Keys in ValuesDictinory kopieren.
                                If ChartValues.Count <= 0 Then
                                    ' When no series exists yet the merged dictionary replaces
                                    ' ChartValues as a whole; later years are appended key by key.
                                    ChartValues = lMergePerYear
                                Else
                                    For Each lYearSeries In lMergePerYear.Keys
                                        If Not ChartValues.ContainsKey(lYearSeries) Then ChartValues.Add(lYearSeries, New List(Of ChartValue))
                                        ChartValues(lYearSeries).AddRange(lMergePerYear(lYearSeries))
                                    Next
                                End If
                                ' The offset grows only for years inside the range, since skipped
                                ' years never reach this branch.
                                lXStepIndex += 4
                            Case "Jahr"
                                For Each lBankAccount In lBankAccountsList
                                    Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), 1, 1), .Name = lBankAccount.Name, .Tag = lBankAccount.ID, .XValue = New Date(CInt(lYear), 1, 1), .X2Value = New Date(CInt(lYear), 1, 1)}
                                    ' Yearly mode uses the last balance FindAll returns for that
                                    ' account and year, in the list's own order, or 0 when there
                                    ' is none.
                                    Dim lLastBalance As CustomTypes.BankAccountBalance = ProgramInfo.BankAccountBalances.FindAll(Function(lBalance) lBalance.Year = CInt(lYear) AndAlso lBalance.BankAccountID = lBankAccount.ID).LastOrDefault

                                    With lChartValue
                                        .YValue = If(IsNothing(lLastBalance), 0, lLastBalance.Balance)
                                        .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                                        If Not ChartValues.ContainsKey(.Name) Then ChartValues.Add(.Name, New List(Of ChartValue))
                                        ChartValues(.Name).Add(lChartValue)
                                    End With
                                Next
                        End Select
                    End If
                Next

            Catch ex As Exception
                Throw CreateNewException("Sub [Calculate_BankAccounts]", ex)
            End Try
        End Sub

        Private Sub Calculate_Categories()
            Try
                ' Clears the shared dictionary once; both category methods only add to it.
                ChartValues.Clear()

                If SummarizedCategories Then
                    CalculateMajorCategories()
                Else
                    CalculateSubCategories()
                End If

            Catch ex As Exception
                Throw CreateNewException("Sub [Calculate_Categories]", ex)
            End Try
        End Sub

        ''' <summary>
        ''' One series per ticked top-level category, keyed by FullName. Each point sums the
        ''' category's own bookings plus those of its children that are ticked too; a ticked child
        ''' under an unticked parent adds nothing. Example: parent 50, ticked child 30, unticked
        ''' child 20 gives 80. Offset bookings are not skipped here.
        ''' </summary>
        Private Sub CalculateMajorCategories()
            Try
                'Werte bezogen auf einen Monat, Datengrundlage ist das Booking
                Dim lSelectedCategoryIDs As List(Of Integer) = GetTrvSelectedIds(TrvCategories)

                'Now calculate...
                Dim lXStepIndex As Integer = 0
                ' Without years no points are added and ChartValues stays empty.
                If ProgramInfo.YearsInDatabase.Count <= 0 Then Exit Sub
                For i = ProgramInfo.YearsInDatabase.Count - 1 To 0 Step -1
                    Dim lYear As String = ProgramInfo.YearsInDatabase(i)
                    ' Per-year collection of monthly points by series name, used for both Monat
                    ' and Quartal before being copied or merged into ChartValues.
                    Dim lQuartalChartValuesDic As New Dictionary(Of String, List(Of ChartValue))

                    If CInt(lYear) < CalculateFrom.Year OrElse CInt(lYear) > CalculateUntil.Year Then
                        '-> Das Jahr ist nicht in der Auswahl...
                    Else
                        Select Case SelectedValueIntervall
                            Case "Monat", "Quartal"
                                For MonthIndex As Byte = 1 To 12
                                    'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
                                    If Not IsMonthOk(MonthIndex, lYear) Then Continue For
                                    Dim lCategoryName As String = GetShortMonthName(MonthIndex) & " " & lYear
                                    ' One booking query per month, shared by all ticked categories
                                    ' of that month.
                                    Dim lBookingListPerMonth As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, lYear, MonthIndex, CalculateUsers, DatabaseValues)

                                    ' Only top-level categories (not isChild) that are ticked in
                                    ' TrvCategories.
                                    For Each lCategory As Category In ProgramInfo.Categories.ToList.FindAll(Function(item) Not item.isChild AndAlso lSelectedCategoryIDs.Contains(item.ID))
                                        Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), MonthIndex, 1), .Name = lCategory.FullName, .Tag = lCategory.ID, .XValue = New Date(CInt(lYear), MonthIndex, 1), .X2Value = New Date(CInt(lYear), MonthIndex, 1)}
                                        With lChartValue
                                            'Die Kategorie, zusammengefasst für den gesamten Monat berechnen.
                                            For Each lbooking In lBookingListPerMonth.FindAll(Function(item) item.CategoryID = CInt(.Tag))
                                                ' Same exact date test as bookings mode, trimming
                                                ' partial first and last months; Kind "Einnahmen"
                                                ' goes to YValue, everything else to Y2Value.
                                                If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                                If lbooking.Kind = "Einnahmen" Then
                                                    .YValue += lbooking.Amount
                                                Else
                                                    .Y2Value += lbooking.Amount
                                                End If
                                            Next

                                            'Die Unterkategorien der aktuellen Kategorie zu den Werten hinzufügen,...sofern die Kategorie ausgewählt ist im TreeView
                                            For Each lChildCategory As Category In lCategory.Children
                                                ' A child's bookings count only if the child itself
                                                ' is ticked.
                                                For Each lbooking In lBookingListPerMonth.FindAll(Function(item) item.CategoryID = lChildCategory.ID AndAlso lSelectedCategoryIDs.Contains(lChildCategory.ID))
                                                    If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                                    If lbooking.Kind = "Einnahmen" Then
                                                        .YValue += lbooking.Amount
                                                    Else
                                                        .Y2Value += lbooking.Amount
                                                    End If
                                                Next
                                            Next

                                            .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                                            .ToolTipText2 = .Name & ", " & FormatCurrency(.Y2Value)

                                            If Not lQuartalChartValuesDic.ContainsKey(.Name) Then lQuartalChartValuesDic.Add(.Name, New List(Of ChartValue))
                                            lQuartalChartValuesDic(.Name).Add(lChartValue)
                                        End With
                                    Next

                                Next

                                ' Quarter merge with the running offset, as in
                                ' Calculate_BankAccounts.
                                If SelectedValueIntervall = "Quartal" Then
                                    Dim lMergePerYear As New Dictionary(Of String, List(Of ChartValue))
                                    Dim lDifference As TimeSpan = CalculateUntil - CalculateFrom
                                    Dim lLabelShort As Boolean = If(lDifference.TotalDays > 365, True, False)
                                    For Each lChartValueEntry In lQuartalChartValuesDic.Keys
                                        lMergePerYear.Add(lChartValueEntry, New List(Of ChartValue))
                                        lMergePerYear(lChartValueEntry).AddRange(MergeToQuater(New Dictionary(Of String, List(Of ChartValue)) From {{lChartValueEntry, lQuartalChartValuesDic(lChartValueEntry)}}, lXStepIndex, lLabelShort)(lChartValueEntry))
                                    Next

                                    'Nun das Dictionary zu den bestehenden Keys in ValuesDictinory kopieren.
                                    If ChartValues.Count <= 0 Then
                                        ' The first year merged replaces the dictionary; later
                                        ' years append to existing keys.
                                        ChartValues = lMergePerYear
                                    Else
                                        For Each lYearSeries In lMergePerYear.Keys
                                            If Not ChartValues.ContainsKey(lYearSeries) Then ChartValues.Add(lYearSeries, New List(Of ChartValue))
                                            ChartValues(lYearSeries).AddRange(lMergePerYear(lYearSeries))
                                        Next
                                    End If
                                    lXStepIndex += 4

                                ElseIf SelectedValueIntervall = "Monat" Then
                                    'Hier ankommen, wenn für ein Jahr für alle Monate berechnet wurde.
                                    lQuartalChartValuesDic.Keys.ToList.ForEach(Sub(Kategorie As String)
                                                                                   'Nun das Dictionary zu den bestehenden Keys in ValuesDictinory kopieren.
                                                                                   If Not ChartValues.ContainsKey(Kategorie) Then ChartValues.Add(Kategorie, New List(Of ChartValue))
                                                                                   ChartValues(Kategorie).AddRange(lQuartalChartValuesDic(Kategorie))
                                                                               End Sub)
                                End If

                            Case "Jahr"
                                ' Yearly mode: one point per ticked top-level category per year,
                                ' dated 1 January, with the same summing rules as the monthly
                                ' branch.
                                Dim lBookingsPerYear As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetYearContent(DatabaseInfo.Connection, lYear, CalculateUsers, DatabaseValues)
                                For Each lCategory As Category In ProgramInfo.Categories.ToList.FindAll(Function(item) Not item.isChild AndAlso lSelectedCategoryIDs.Contains(item.ID))
                                    Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), 1, 1), .Name = lCategory.FullName, .Tag = lCategory.ID, .XValue = New Date(CInt(lYear), 1, 1), .X2Value = New Date(CInt(lYear), 1, 1)}
                                    With lChartValue
                                        'Es werden nur Zahlen für die Hauptkategorien angezeigt.
                                        For Each lbooking In lBookingsPerYear.FindAll(Function(item) item.CategoryID = CInt(.Tag))
                                            If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                            If lbooking.Kind = "Einnahmen" Then
                                                .YValue += lbooking.Amount
                                            Else
                                                .Y2Value += lbooking.Amount
                                            End If
                                        Next

                                        'Die Unterkategorien der aktuellen Kategorie zu den Werten hinzufügen...sofern die Kategorie ausgewählt ist im TreeView
                                        For Each lChildCategory As Category In lCategory.Children
                                            For Each lbooking In lBookingsPerYear.FindAll(Function(item) item.CategoryID = lChildCategory.ID AndAlso lSelectedCategoryIDs.Contains(lChildCategory.ID))
                                                If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                                If lbooking.Kind = "Einnahmen" Then
                                                    .YValue += lbooking.Amount
                                                Else
                                                    .Y2Value += lbooking.Amount
                                                End If
                                            Next
                                        Next

                                        .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                                        .ToolTipText2 = .Name & ", " & FormatCurrency(.Y2Value)
                                        If Not ChartValues.ContainsKey(.Name) Then ChartValues.Add(.Name, New List(Of ChartValue))
                                        ChartValues(.Name).Add(lChartValue)
                                    End With
                                Next

                        End Select
                    End If
                Next

            Catch ex As Exception
                Throw New Exception("Function[CalculateMajorCategories]", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Like CalculateMajorCategories, but every ticked category, parent or child, is a series
        ''' of its own holding only its own bookings; a parent's value does not include its
        ''' children.
        ''' </summary>
        Private Sub CalculateSubCategories()
            Try
                'Werte bezogen auf einen Monat, Datengrundlage ist das Booking
                Dim lSelectedCategoryIDs As List(Of Integer) = GetTrvSelectedIds(TrvCategories)

                'Now calculate...
                Dim lXStepIndex As Integer = 0
                If ProgramInfo.YearsInDatabase.Count <= 0 Then Exit Sub
                For i = ProgramInfo.YearsInDatabase.Count - 1 To 0 Step -1
                    Dim lYear As String = ProgramInfo.YearsInDatabase(i)
                    Dim lQuartalChartValuesDic As New Dictionary(Of String, List(Of ChartValue))

                    If CInt(lYear) < CalculateFrom.Year OrElse CInt(lYear) > CalculateUntil.Year Then
                        '-> Das Jahr ist nicht in der Auswahl...
                    Else
                        Select Case SelectedValueIntervall
                            Case "Monat", "Quartal"
                                For MonthIndex As Byte = 1 To 12
                                    'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
                                    If Not IsMonthOk(MonthIndex, lYear) Then Continue For
                                    Dim lCategoryName As String = GetShortMonthName(MonthIndex) & " " & lYear
                                    ' One booking query per month, shared by all ticked categories
                                    ' of that month.
                                    Dim lBookingListPerMonth As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, lYear, MonthIndex, CalculateUsers, DatabaseValues)

                                    ' The ticked categories are gathered from
                                    ' ProgramInfo.Categories and each entry's direct children, and
                                    ' the list is rebuilt for every month.
                                    Dim lChildCategoryList As New List(Of Category)
                                    ProgramInfo.Categories.ToList.ForEach(Sub(item)
                                                                              If lSelectedCategoryIDs.Contains(item.ID) Then lChildCategoryList.Add(item)

                                                                              For Each itemChild In item.Children
                                                                                  If lSelectedCategoryIDs.Contains(itemChild.ID) Then lChildCategoryList.Add(itemChild)
                                                                              Next
                                                                          End Sub)

                                    For Each lCategory As Category In lChildCategoryList
                                        Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), MonthIndex, 1), .Name = lCategory.FullName, .Tag = lCategory.ID, .XValue = New Date(CInt(lYear), MonthIndex, 1), .X2Value = New Date(CInt(lYear), MonthIndex, 1)}
                                        With lChartValue
                                            'Die Kategorie, zusammengefasst für den gesamten Monat berechnen.
                                            For Each lbooking In lBookingListPerMonth.FindAll(Function(item) item.CategoryID = CInt(.Tag))
                                                If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                                If lbooking.Kind = "Einnahmen" Then
                                                    .YValue += lbooking.Amount
                                                Else
                                                    .Y2Value += lbooking.Amount
                                                End If
                                            Next

                                            .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                                            .ToolTipText2 = .Name & ", " & FormatCurrency(.Y2Value)

                                            If Not lQuartalChartValuesDic.ContainsKey(.Name) Then lQuartalChartValuesDic.Add(.Name, New List(Of ChartValue))
                                            lQuartalChartValuesDic(.Name).Add(lChartValue)
                                        End With
                                    Next

                                Next

                                ' Quarter merge with the running offset, as in
                                ' CalculateMajorCategories.
                                If SelectedValueIntervall = "Quartal" Then
                                    Dim lMergePerYear As New Dictionary(Of String, List(Of ChartValue))
                                    Dim lDifference As TimeSpan = CalculateUntil - CalculateFrom
                                    Dim lLabelShort As Boolean = If(lDifference.TotalDays > 365, True, False)
                                    For Each lChartValueEntry In lQuartalChartValuesDic.Keys
                                        lMergePerYear.Add(lChartValueEntry, New List(Of ChartValue))
                                        lMergePerYear(lChartValueEntry).AddRange(MergeToQuater(New Dictionary(Of String, List(Of ChartValue)) From {{lChartValueEntry, lQuartalChartValuesDic(lChartValueEntry)}}, lXStepIndex, lLabelShort)(lChartValueEntry))
                                    Next

                                    'Nun das Dictionary zu den bestehenden Keys in ValuesDictinory kopieren.
                                    If ChartValues.Count <= 0 Then
                                        ChartValues = lMergePerYear
                                    Else
                                        For Each lYearSeries In lMergePerYear.Keys
                                            If Not ChartValues.ContainsKey(lYearSeries) Then ChartValues.Add(lYearSeries, New List(Of ChartValue))
                                            ChartValues(lYearSeries).AddRange(lMergePerYear(lYearSeries))
                                        Next
                                    End If
                                    lXStepIndex += 4

                                ElseIf SelectedValueIntervall = "Monat" Then
                                    'Hier ankommen, wenn für ein Jahr für alle Monate berechnet wurde.
                                    lQuartalChartValuesDic.Keys.ToList.ForEach(Sub(Kategorie As String)
                                                                                   'Nun das Dictionary zu den bestehenden Keys in ValuesDictinory kopieren.
                                                                                   If Not ChartValues.ContainsKey(Kategorie) Then ChartValues.Add(Kategorie, New List(Of ChartValue))
                                                                                   ChartValues(Kategorie).AddRange(lQuartalChartValuesDic(Kategorie))
                                                                               End Sub)
                                End If

                            Case "Jahr"
                                ' Yearly mode: one point per ticked category per year, summing
                                ' only that category's own bookings within the date range.
                                Dim lBookingsPerYear As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetYearContent(DatabaseInfo.Connection, lYear, CalculateUsers, DatabaseValues)

                                Dim lChildCategoryList As New List(Of Category)
                                ProgramInfo.Categories.ToList.ForEach(Sub(item)
                                                                          If lSelectedCategoryIDs.Contains(item.ID) Then lChildCategoryList.Add(item)

                                                                          For Each itemChild In item.Children
                                                                              If lSelectedCategoryIDs.Contains(itemChild.ID) Then lChildCategoryList.Add(itemChild)
                                                                          Next
                                                                      End Sub)

                                For Each lCategory As Category In lChildCategoryList
                                    Dim lChartValue As New ChartValue With {.AxisXLabel = New Date(CInt(lYear), 1, 1), .Name = lCategory.FullName, .Tag = lCategory.ID, .XValue = New Date(CInt(lYear), 1, 1), .X2Value = New Date(CInt(lYear), 1, 1)}
                                    With lChartValue
                                        For Each lbooking In lBookingsPerYear.FindAll(Function(item) item.CategoryID = CInt(.Tag))
                                            If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                            If lbooking.Kind = "Einnahmen" Then
                                                .YValue += lbooking.Amount
                                            Else
                                                .Y2Value += lbooking.Amount
                                            End If
                                        Next

                                        .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                                        .ToolTipText2 = .Name & ", " & FormatCurrency(.Y2Value)
                                        If Not ChartValues.ContainsKey(.Name) Then ChartValues.Add(.Name, New List(Of ChartValue))
                                        ChartValues(.Name).Add(lChartValue)
                                    End With
                                Next

                        End Select
                    End If
                Next

            Catch ex As Exception
                Throw New Exception("Function[CalculateMajorCategories]", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Click-Event für die Treeview's
        ''' </summary>
        ''' <param name="sender">wpf_Control as object</param>
        ''' <param name="e">EventArgs</param>
        Private Sub TrvItemCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
            ' Any tick change in either tree recalculates, without the HasFocus check used by the
            ' property handlers.
            StartWorker(New List(Of EWorkerJob) From {EWorkerJob.Calculate})
        End Sub

        ''' <summary>
        ''' Builds the summary for one category and publishes it through StatisticClickedCategory,
        ''' synchronously on the calling thread. Totals, counts and averages cover the months in
        ''' range; the month comparison uses ProgramInfo.SelectedYear and SelectedMonth.
        ''' </summary>
        Private Sub CalculateCategoryStatistic(ByVal ID As Integer, ByVal Name As String)
            Try
                Dim lCategoryStatistic As New CategoryStatistic With {.Name = Name, .ID = ID}
                Dim lSelectedCategoryIDs As New List(Of Integer) From {ID}
                Dim lCheckedTreeIDs As List(Of Integer) = GetTrvSelectedIds(TrvCategories)
                ProgramInfo.Categories.ToList.ForEach(Sub(Kategorie)
                                                          If Kategorie.ID = ID Then
                                                              Kategorie.Children.ForEach(Sub(Children)
                                                                                             ' The checked children's IDs join only in summarized mode.
                                                                                             ' This matches CalculateMajorCategories, where a
                                                                                             ' parent bar also holds its checked children.
                                                                                             If SummarizedCategories AndAlso lCheckedTreeIDs.Contains(Children.ID) Then lSelectedCategoryIDs.Add(Children.ID)
                                                                                         End Sub)
                                                          End If
                                                      End Sub)

                ' Months in range across all database years, the divisor of MonthlyAverage.
                Dim lMonthCounter As Integer = 0
                ' Counted bookings of either kind, the divisor of ValuePerBooking.
                Dim lBookingCounter As Integer = 0

                For i = ProgramInfo.YearsInDatabase.Count - 1 To 0 Step -1
                    Dim lYear As String = ProgramInfo.YearsInDatabase(i)
                    Dim lList As New List(Of ChartValue)

                    If CInt(lYear) < CalculateFrom.Year OrElse CInt(lYear) > CalculateUntil.Year Then
                        '-> Das Jahr ist nicht in der Auswahl...
                    Else
                        For MonthIndex As Byte = 1 To 12
                            'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
                            If Not IsMonthOk(MonthIndex, lYear) Then Continue For
                            lMonthCounter += 1

                            ' One booking query per month in range, filtered below to the selected
                            ' IDs and the exact date range.
                            Dim lBookingList = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, lYear, MonthIndex, CalculateUsers, DatabaseValues)
                            For Each lbooking In lBookingList.FindAll(Function(item) lSelectedCategoryIDs.Contains(item.CategoryID))
                                If lbooking.Date > CalculateUntil OrElse lbooking.Date < CalculateFrom Then Continue For
                                lBookingCounter += 1
                                lCategoryStatistic.BookingCount += 1
                                ' Here the Kind "Ausgabe" is expenditure and every other kind
                                ' revenue, whereas the chart sums test for "Einnahmen".
                                If lbooking.Kind = "Ausgabe" Then
                                    lCategoryStatistic.Expenditure += lbooking.Amount
                                Else
                                    lCategoryStatistic.Revenue += lbooking.Amount
                                End If

                                If lbooking.Kind = "Ausgabe" AndAlso ShowExpenditure Then
                                    ' Tracks the largest single amount of the shown kind and its
                                    ' date; with <= a later booking of equal amount takes over the
                                    ' date.
                                    If lCategoryStatistic.MaxValue <= lbooking.Amount Then
                                        lCategoryStatistic.DateOfMaxValue = lbooking.Date
                                        lCategoryStatistic.MaxValue = lbooking.Amount
                                    End If
                                ElseIf Not ShowExpenditure AndAlso Not lbooking.Kind = "Ausgabe" Then
                                    If lCategoryStatistic.MaxValue <= lbooking.Amount Then
                                        lCategoryStatistic.DateOfMaxValue = lbooking.Date
                                        lCategoryStatistic.MaxValue = lbooking.Amount
                                    End If
                                End If
                            Next
                        Next
                    End If
                Next

                'Calculate AverageCount
                If lBookingCounter > 0 Then
                    ' Averages are rounded to two places and set only for the shown kind when its
                    ' total is positive. The divisor counts bookings of both kinds: expenditure
                    ' 300 with three expense bookings and one revenue booking gives 75 per
                    ' booking.
                    If lCategoryStatistic.Expenditure > 0 AndAlso ShowExpenditure Then lCategoryStatistic.ValuePerBooking = CDec(Math.Round(lCategoryStatistic.Expenditure / lBookingCounter, 2))
                    If lCategoryStatistic.Revenue > 0 AndAlso Not ShowExpenditure Then lCategoryStatistic.ValuePerBooking = CDec(Math.Round(lCategoryStatistic.Revenue / lBookingCounter, 2))
                End If

                'Calculate average costs per Month
                If lMonthCounter > 0 Then
                    ' Example: expenditure 300 over three months in range gives a MonthlyAverage
                    ' of 100.
                    If lCategoryStatistic.Expenditure > 0 AndAlso ShowExpenditure Then lCategoryStatistic.MonthlyAverage = CDec(Math.Round(lCategoryStatistic.Expenditure / lMonthCounter, 2))
                    If lCategoryStatistic.Revenue > 0 AndAlso Not ShowExpenditure Then lCategoryStatistic.MonthlyAverage = CDec(Math.Round(lCategoryStatistic.Revenue / lMonthCounter, 2))
                End If

                With ProgramInfo
                    'Calculate SelectedMonthCosts minus MonthlyAverage Costs...
                    Dim lSelectedMonthValues As List(Of Booking) = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, .SelectedYear, .SelectedMonth, CalculateUsers, DatabaseValues)
                    Dim lSelectedCategoryValues As New Model.Category
                    Dim lPreviousMonthCategoryValues As New Model.Category

                    For Each lBooking As Booking In lSelectedMonthValues.FindAll(Function(item) lSelectedCategoryIDs.Contains(item.CategoryID))
                        If lBooking.Kind = "Ausgabe" Then
                            lSelectedCategoryValues.Expenditure += lBooking.Amount
                        Else
                            lSelectedCategoryValues.Revenue += lBooking.Amount
                        End If
                    Next

                    'Calculate Difference To PreviousMonth
                    Dim lPreviousMonth As Date = DateAdd(DateInterval.Month, -1, DateSerial(CInt(.SelectedYear), .SelectedMonth, 1))
                    ' The previous month comes from DateAdd on the first of the selected month, so
                    ' January 2021 is compared with December 2020.
                    lSelectedMonthValues = IUContainer.Resolve(Of Controller.Database.Content.Bookings)().GetMonthContent(DatabaseInfo.Connection, CStr(lPreviousMonth.Year), CByte(lPreviousMonth.Month), CalculateUsers, DatabaseValues)

                    For Each lBooking As Booking In lSelectedMonthValues.FindAll(Function(item) lSelectedCategoryIDs.Contains(item.CategoryID))
                        If lBooking.Kind = "Ausgabe" Then
                            lPreviousMonthCategoryValues.Expenditure += lBooking.Amount
                        Else
                            lPreviousMonthCategoryValues.Revenue += lBooking.Amount
                        End If
                    Next

                    With lCategoryStatistic
                        If ShowExpenditure Then
                            .DifferenceValueThisMonth = lSelectedCategoryValues.Expenditure - .MonthlyAverage
                            ' Percent difference is the rounded ratio minus 100: 120 against an
                            ' average of 100 gives 20, 80 gives -20. It is set only when both
                            ' values are positive.
                            If lSelectedCategoryValues.Expenditure > 0 AndAlso .MonthlyAverage > 0 Then .DifferencePercentThisMonth = CSng(Math.Round(((lSelectedCategoryValues.Expenditure * 100) / .MonthlyAverage), 2) - 100)
                            .DifferenceValuePreviousMonth = lSelectedCategoryValues.Expenditure - lPreviousMonthCategoryValues.Expenditure
                            If lSelectedCategoryValues.Expenditure > 0 AndAlso lPreviousMonthCategoryValues.Expenditure > 0 Then .DifferencePercentPreviousMonth = CSng(Math.Round(((lSelectedCategoryValues.Expenditure * 100) / lPreviousMonthCategoryValues.Expenditure), 2) - 100)
                            ' An empty previous month sets the percentage to 100, overriding any
                            ' value computed just before.
                            If lPreviousMonthCategoryValues.Expenditure = 0 Then .DifferencePercentPreviousMonth = 100
                        End If
                        If Not ShowExpenditure Then
                            .DifferenceValueThisMonth = lSelectedCategoryValues.Revenue - .MonthlyAverage
                            ' Same comparisons as the expenditure branch, applied to revenue.
                            If lSelectedCategoryValues.Revenue > 0 AndAlso .MonthlyAverage > 0 Then .DifferencePercentThisMonth = CSng(Math.Round(((lSelectedCategoryValues.Revenue * 100) / .MonthlyAverage), 2) - 100)
                            .DifferenceValuePreviousMonth = lSelectedCategoryValues.Revenue - lPreviousMonthCategoryValues.Revenue
                            If lSelectedCategoryValues.Revenue > 0 AndAlso lPreviousMonthCategoryValues.Revenue > 0 Then .DifferencePercentPreviousMonth = CSng(Math.Round(((lSelectedCategoryValues.Revenue * 100) / lPreviousMonthCategoryValues.Revenue), 2) - 100)
                            If lPreviousMonthCategoryValues.Revenue = 0 Then .DifferencePercentPreviousMonth = 100
                        End If
                    End With
                End With

                ' Assigning raises PropertyChanged so the view shows the new summary.
                StatisticClickedCategory = lCategoryStatistic

            Catch ex As Exception
                MsgBox(lng.GetValue("Statistic", "ChartItemClickError", "Beim Berechnen der Werte für die gewählte Kategorie ist ein Fehler aufgetreten.") & ControlChars.NewLine & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Sub [CreateBarChart]", ex))
            End Try
        End Sub

        Private Sub CategoryChartItemClicked(sender As Object, e As MouseButtonEventArgs)
            If IsNothing(sender) Then Exit Sub
            Dim lDataPoint As DataPoint = TryCast(sender, DataPoint)
            If IsNothing(lDataPoint) Then Exit Sub
            ' Tag and Name come from the Tag and Name mappings of the chart builders, so Tag holds
            ' the category ID and Name its FullName.
            CalculateCategoryStatistic(CInt(lDataPoint.Tag), lDataPoint.Name)
        End Sub

#End Region

#Region " Statistic Methods - TreeViews "

        ''' <summary>
        ''' Rebuilds the category tree from ProgramInfo.Categories, keeping previous ticks by ID
        ''' unless TrvSelectAllChanged is set. An item is ticked when TrvSelectAll is True or its ID
        ''' was ticked before; after a select-all change with TrvSelectAll False every item ends up
        ''' unticked.
        ''' </summary>
        Private Sub CreateCategoriesTreeView(ByVal TrvSelectAllChanged As Boolean)
            Dim lSelectedTreeItems As New List(Of Integer)
            ' Ticks must be read before Clear, which discards the old items.
            If Not TrvSelectAllChanged Then lSelectedTreeItems = GetTrvSelectedIds(TrvCategories)
            TrvCategories.Clear()

            For Each Kategorie In ProgramInfo.Categories
                ' The ID is stored in Tag as a string for GetTrvSelectedIds.
                Dim lParentItem As New TreeItem(Kategorie.Name) With {.IsChecked = If(TrvSelectAll, True, If(lSelectedTreeItems.Contains(Kategorie.ID), True, False))}
                With lParentItem
                    .Tag = Kategorie.ID.ToString
                    .IsExpanded = False
                    ' Every parent and child item reports tick changes to TrvItemCheckChanged,
                    ' which starts a recalculation.
                    AddHandler .CheckedChanged, AddressOf TrvItemCheckChanged
                End With

                For Each Children In Kategorie.Children
                    Dim lChildItem As New TreeItem(Children.Name) With {.IsChecked = If(TrvSelectAll, True, If(lSelectedTreeItems.Contains(Children.ID), True, False))}
                    With lChildItem
                        .Tag = Children.ID.ToString
                        lParentItem.Children.Add(lChildItem)
                        AddHandler .CheckedChanged, AddressOf TrvItemCheckChanged
                    End With
                Next
                TrvCategories.Add(lParentItem)
                If Not IsNothing(lParentItem) Then lParentItem.Initialize()
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the account tree: one root tagged "0" with a child per account in
        ''' ProgramInfo.BankAccounts. Earlier ticks are restored by ID; when nothing was ticked
        ''' before, such as on the first build, every account is ticked.
        ''' </summary>
        Private Sub CreateBankAccountTreeView()
            'Anzeigen, welche Items ausgewählt waren.
            Dim lSelectedTreeItems As List(Of Integer) = GetTrvSelectedIds(TrvBankAccounts)
            TrvBankAccounts.Clear()

            TrvBankAccounts.Add(New TreeItem(lng.GetValue("Global", "Account", "Konto")) With {.Tag = "0", .IsExpanded = True})
            For Each lAccount In ProgramInfo.BankAccounts
                Dim lItemChild As New TreeItem(lAccount.Name) With {.Tag = lAccount.ID.ToString, .IsExpanded = True}
                TrvBankAccounts(0).Children.Add(lItemChild)
                If Not IsNothing(TrvBankAccounts(0)) Then TrvBankAccounts(0).Initialize()
            Next

            ' Ticks are applied before TrvItemCheckChanged is bound below.
            TrvBankAccounts(0).Children.ForEach(Sub(lTreeItem) If lSelectedTreeItems.Count <= 0 OrElse lSelectedTreeItems.Contains(CInt(lTreeItem.Tag)) Then lTreeItem.IsChecked = True)

            TrvBankAccounts(0).BindEvent(Me, "CheckedChanged", AddressOf TrvItemCheckChanged, True)
        End Sub

        ''' <summary>
        ''' Walks the tree depth-first, each ticked item before its children, parsing every Tag with
        ''' CInt; a non-numeric Tag ends in the catch, which shows a message and re-throws.
        ''' </summary>
        Private Function GetTrvSelectedIds(ByVal ParentNode As CustomTypes.ObservableCollection(Of TreeItem)) As List(Of Integer)
            Try
                Dim lSelectedTreeItems As New List(Of Integer)
                For Each lTreeItem In ParentNode
                    If lTreeItem.IsChecked Then lSelectedTreeItems.Add(CInt(lTreeItem.Tag))
                    If lTreeItem.Children.Count > 0 Then lSelectedTreeItems.AddRange(GetTrvSelectedIds(lTreeItem.Children))
                Next
                Return lSelectedTreeItems
            Catch ex As Exception
                MsgBox(lng.GetValue("Statistic", "GetTrvSelectedIds", "Beim Ermitteln der markierten TreeView - Elemente ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                Throw New Exception("Function[GetTrvSelectedIds]", ex)
            End Try
        End Function

#End Region

#Region " Statistic Methods - Others "

        ''' <summary>
        ''' Compares first-of-month dates, so only year and month of the range count. Example:
        ''' CalculateFrom 15 March 2021 and CalculateUntil 2 May 2021 accept March, April and May
        ''' 2021.
        ''' </summary>
        Private Function IsMonthOk(ByVal Month As Byte, ByVal Year As String) As Boolean
            'Entscheiden, welcher Zeitintervall als gültig angesehen wird.
            'Ob der Monat der Zeitperiode entspricht...
            Dim lUntil As New Date(CalculateUntil.Year, CalculateUntil.Month, 1)
            Dim lFrom As New Date(CalculateFrom.Year, CalculateFrom.Month, 1)
            If New Date(CInt(Year), Month, 1) <= lUntil AndAlso New Date(CInt(Year), Month, 1) >= lFrom Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Folds monthly points into quarter points per key. Points are read in order; a new
        ''' quarter point starts with the first point and at each month 1, 4, 7 or 10, and every
        ''' point's YValue and Y2Value are added to the current one. XValue is XValueStart plus the
        ''' quarter number. Example: February to June give quarter 1 from February and March and
        ''' quarter 2 from April to June.
        ''' </summary>
        Private Function MergeToQuater(ByVal ValuesToMerge As Dictionary(Of String, List(Of ChartValue)), ByVal XValueStart As Integer, ByVal ShortAxisLabel As Boolean) As Dictionary(Of String, List(Of ChartValue))
            Try

                Dim lResultDic As New Dictionary(Of String, List(Of ChartValue))
                Dim lGlobalString As String = String.Empty
                ' A start of 1 counts as 0, which lets Calculate_Bookings pass 1 for an empty
                ' series and still get quarters 1 to 4.
                If XValueStart = 1 Then XValueStart = 0
                For Each Kategorie In ValuesToMerge.Keys
                    If Not lResultDic.ContainsKey(Kategorie) Then lResultDic.Add(Kategorie, New List(Of ChartValue))

                    Dim lChartValue As ChartValue = Nothing
                    For Each item In ValuesToMerge(Kategorie)
                        ' Label suffix: ". " plus the quarter text and the year in the long form,
                        ' "/" plus the year in the short form, using the year of the point being
                        ' read.
                        If Not ShortAxisLabel Then
                            lGlobalString = ". " & lng.GetValue("Statistic", "IntervallQuarter", "Quartal") & " "
                        Else
                            lGlobalString = "/"
                        End If
                        If IsDate(item.XValue) Then lGlobalString &= CDate(item.XValue).Year

                        If IsNothing(lChartValue) OrElse CDate(item.XValue).Month Mod 3 = 1 Then
                            'Hier Ankommen, wenn die Abschnitte zum neuen Quartal gewechselt werden...
                            Dim lQuarter As Byte = CByte((CDate(item.XValue).Month - 1) \ 3 + 1)
                            lChartValue = New ChartValue With {.AxisXLabel = lQuarter & lGlobalString, .Name = item.Name, .Tag = item.Tag, .XValue = XValueStart + lQuarter, .X2Value = XValueStart + lQuarter}
                        End If

                        With lChartValue
                            .Y2Value += item.Y2Value
                            .YValue += item.YValue
                            .ToolTipText = .Name & ", " & FormatCurrency(.YValue)
                            .ToolTipText2 = .Name & ", " & FormatCurrency(.Y2Value)

                            ' The Contains test keeps a quarter point from being appended again
                            ' for each later month added to it.
                            If lResultDic(Kategorie).Contains(lChartValue) = False Then lResultDic(Kategorie).Add(lChartValue)
                        End With
                    Next
                Next

                Return lResultDic

            Catch ex As Exception
                Throw CreateNewException("Function [MergeToQuater]", ex)
            End Try
        End Function

        ''' <summary>
        ''' Requests the full job list, both trees, all bookings, then Calculate, with no focus
        ''' check.
        ''' </summary>
        Public Overrides Sub isSwitchToView()
            StartWorker(New List(Of EWorkerJob) From {EWorkerJob.CreateCategoryTreeView, EWorkerJob.CreateBankAccountTreeView, EWorkerJob.ReadAllBookings, EWorkerJob.Calculate})
        End Sub

#End Region

    End Class

End Namespace
