' Backs a category statistics view. A tree of checkable categories decides which category IDs
' count. A background worker sums their revenue or expenditure into a pie-chart list and a
' per-month dictionary, and on completion a Visifire pie chart is built. Clicking a pie slice
' toggles a matching monthly line series in a separate line chart, which is rebuilt from copies of
' the series it already showed. Paired boolean properties act as radio pairs (private/global,
' year/month, revenue/expenditure, major/sub categories) and decide which source collections and
' fields the calculation reads, and switching to the view or a repository update rebuilds the tree
' and recalculates.
Imports Finanzmanager.Model
Imports Visifire.Charts
Imports Finanzmanager.Repositories
Imports System.ComponentModel
Imports System.Windows.Input
Imports Finanzmanager.CustomTypes
Imports System.Windows
Imports Finanzmanager.ViewModel.Window
Imports Fluent
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Classes.Functions
Imports System.Windows.Media.Effects
Imports Finanzmanager.ViewModel.Control

Namespace Finanzmanager.ViewModel.Usercontrols
    Public Class CategoriesPage
        Inherits WorkspaceBase

#Region "Fields"

        ''' <summary>
        ''' Raised with True after a new pie chart is built or when the line chart has been emptied
        ''' again, and with False when a slice is clicked while no line series is shown; the Boolean
        ''' argument tells listeners which of these cases happened.
        ''' </summary>
        Public Event AnimateChartContainer(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
        ''' <summary>
        ''' The option pairs below start as private values, year values, expenditure and major
        ''' categories; within each pair exactly one field is True, and the setters keep it so.
        ''' </summary>
        Private _ShowGlobalValues As Boolean = False
        Private _ShowPrivateValues As Boolean = True
        Private _ShowMonthValues As Boolean = False
        Private _ShowYearValues As Boolean = True
        Private _ShowRevenue As Boolean = False
        Private _ShowExpenditure As Boolean = True
        Private _ShowSubCategories As Boolean = False
        Private _ShowMajorCategories As Boolean = True
        ''' <summary>
        ''' Mirrors the select-all check box; isSwitchToView resets this field to True without
        ''' touching the tree items.
        ''' </summary>
        Private _ChcSelectAll As Boolean = True
        Private _TrvCategories As New CustomTypes.ObservableCollection(Of ViewModel.Control.TreeItem)
        Private _LineChart As Visifire.Charts.Chart

        ''' <summary>
        ''' Runs the calculation off the UI thread; the two result fields below are replaced in
        ''' DoWork and read in RunWorkerCompleted and by slice clicks.
        ''' </summary>
        Private WithEvents BGW As New BackgroundWorker
        ''' <summary>
        ''' One Category per pie slice with already summed amounts, filled by
        ''' CalculateMajorCategories or CalculateSubCategories.
        ''' </summary>
        Private CalculatedValuesPie As New List(Of Category)
        ''' <summary>
        ''' Per-month category lists keyed by month number; PieChartItemClicked looks up the keys 1
        ''' to 12.
        ''' </summary>
        Private CalculatedValuesLine As New Dictionary(Of Byte, List(Of Category))

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Only the commands are created here; the tree and the charts are filled later, when
        ''' isSwitchToView runs.
        ''' </summary>
        Public Sub New(ByVal Name As String)
            MyBase.New(Name)

            CreateCommands()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' This auto-property raises no change notification itself, so CreatePieChart announces it
        ''' explicitly once the chart is fully configured.
        ''' </summary>
        Public Property PieChart As Visifire.Charts.Chart

        ''' <summary>
        ''' Notifies on every assignment, including Nothing, so the view drops the old chart
        ''' instance.
        ''' </summary>
        Public Property LineChart As Visifire.Charts.Chart
            Get
                Return _LineChart
            End Get
            Set(ByVal value As Visifire.Charts.Chart)
                _LineChart = value
                OnPropertyChanged("LineChart")
            End Set
        End Property

        Public ReadOnly Property TrvCategories As CustomTypes.ObservableCollection(Of ViewModel.Control.TreeItem)
            Get
                Return _TrvCategories
            End Get
        End Property

        ''' <summary>
        ''' Assigning False is ignored; assigning True clears ShowPrivateValues and notifies it, so
        ''' the pair behaves like two radio buttons. Only the partner property is announced, not
        ''' this one.
        ''' </summary>
        Public Property ShowGlobalValues As Boolean
            Get
                Return _ShowGlobalValues
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowGlobalValues Then
                    If value Then
                        _ShowGlobalValues = value
                        _ShowPrivateValues = Not _ShowGlobalValues
                        OnPropertyChanged("ShowPrivateValues")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same radio-pair rule as ShowGlobalValues, with the roles swapped.
        ''' </summary>
        Public Property ShowPrivateValues As Boolean
            Get
                Return _ShowPrivateValues
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowPrivateValues Then
                    If value Then
                        _ShowPrivateValues = value
                        _ShowGlobalValues = Not _ShowPrivateValues
                        OnPropertyChanged("ShowGlobalValues")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same radio-pair rule: only True is accepted, and it clears ShowYearValues.
        ''' </summary>
        Public Property ShowMonthValues As Boolean
            Get
                Return _ShowMonthValues
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowMonthValues Then
                    If value Then
                        _ShowMonthValues = value
                        _ShowYearValues = Not _ShowMonthValues
                        OnPropertyChanged("ShowYearValues")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same radio-pair rule: only True is accepted, and it clears ShowMonthValues.
        ''' </summary>
        Public Property ShowYearValues As Boolean
            Get
                Return _ShowYearValues
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowYearValues Then
                    If value Then
                        _ShowYearValues = value
                        _ShowMonthValues = Not _ShowYearValues
                        OnPropertyChanged("ShowMonthValues")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same radio-pair rule: only True is accepted, and it clears ShowExpenditure.
        ''' </summary>
        Public Property ShowRevenue As Boolean
            Get
                Return _ShowRevenue
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowRevenue Then
                    If value Then
                        _ShowRevenue = value
                        _ShowExpenditure = Not _ShowRevenue
                        OnPropertyChanged("ShowExpenditure")
                    End If
                End If
            End Set
        End Property

        Public Property ShowExpenditure As Boolean
            Get
                Return _ShowExpenditure
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowExpenditure Then
                    If value Then
                        _ShowExpenditure = value
                        _ShowRevenue = Not _ShowExpenditure
                        OnPropertyChanged("ShowRevenue")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same radio-pair rule: only True is accepted, and it clears ShowMajorCategories.
        ''' </summary>
        Public Property ShowSubCategories As Boolean
            Get
                Return _ShowSubCategories
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowSubCategories Then
                    If value Then
                        _ShowSubCategories = value
                        _ShowMajorCategories = Not _ShowSubCategories
                        OnPropertyChanged("ShowMajorCategories")
                    End If
                End If
            End Set
        End Property

        Public Property ShowMajorCategories As Boolean
            Get
                Return _ShowMajorCategories
            End Get
            Set(ByVal value As Boolean)
                If value <> _ShowMajorCategories Then
                    If value Then
                        _ShowMajorCategories = value
                        _ShowSubCategories = Not _ShowMajorCategories
                        OnPropertyChanged("ShowSubCategories")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the option pairs, False is applied too: IsChecked is set on each top-level tree
        ''' item, then the tree and the flag are announced so the bound controls refresh.
        ''' </summary>
        Public Property ChcSelectAll As Boolean
            Get
                Return _ChcSelectAll
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    _TrvCategories.ToList.ForEach(Sub(Child) Child.IsChecked = True)
                Else
                    _TrvCategories.ToList.ForEach(Sub(Child) Child.IsChecked = False)
                End If
                _ChcSelectAll = value
                OnPropertyChanged("TrvCategories")
                OnPropertyChanged("ChcSelectAll")
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Es werden alle Commands erzeugt, welche für die View
        ''' notwendig sind
        ''' </summary>
        Private Sub CreateCommands()
            ' Clearing first means every call leaves exactly these two commands keyed by name.
            _Commands.Clear()

            ' Both commands are handled by CommandFired, which dispatches on the strings "BtnShow"
            ' and "HyperlinkStatistic".
            _Commands.Add("BtnShow", New Command("BtnShow", lng.GetValue("Global", "BtnShow", "Anzeigen"), New CustomTypes.RelayCommand(AddressOf CommandFired, Nothing, False)))
            _Commands.Add("HyperlinkStatistic", New Command("HyperlinkStatistic", "", New CustomTypes.RelayCommand(AddressOf CommandFired, Nothing, False)))
        End Sub

        ''' <summary>
        ''' Es wird das Command geprüft welches ausgeführt
        ''' werden soll und führt die entsprechende Aktion aus
        ''' </summary>
        ''' <param name="CommandTag">Tag mit dem Namen des Commands</param>
        Private Sub CommandFired(ByVal CommandTag As Object)
            ' A missing tag does nothing, and an unknown string falls through the Select Case
            ' without effect.
            If IsNothing(CommandTag) Then Exit Sub

            Select Case CType(CommandTag, String)
                Case "BtnShow"
                    ' A click while a calculation is still running is dropped rather than queued,
                    ' because RunWorkerAsync on a busy BackgroundWorker throws.
                    If Not BGW.IsBusy Then BGW.RunWorkerAsync()
                Case "HyperlinkStatistic"
                    ' Replaces the main window's active workspace with a Statistic view resolved
                    ' from the Unity container, with its Name constructor argument overridden to
                    ' "Statistic".
                    With CType(System.Windows.Application.Current.MainWindow.DataContext, MainWindow)
                        .ActiveWorkspace = IUContainer.Resolve(Of Statistic)(New ParameterOverrides From {{"Name", "Statistic"}})
                    End With
            End Select
        End Sub

#Region "BackgroundWorker"

        ''' <summary>
        ''' Both result collections are replaced rather than cleared, so a chart still bound to the
        ''' previous lists keeps its data until completion rebuilds it.
        ''' </summary>
        Private Sub BGW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BGW.DoWork
            CalculatedValuesPie = New List(Of Category)
            CalculatedValuesLine = New Dictionary(Of Byte, List(Of Category))

            ' The Boolean result of either calculation is discarded; on failure they have already
            ' shown a message, and completion still draws whatever was collected.
            If ShowMajorCategories Then
                CalculateMajorCategories()
            Else
                CalculateSubCategories()
            End If
        End Sub

        Private Sub BGW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGW.RunWorkerCompleted

            ' Both charts are cleared before CreatePieChart assigns the new pie chart. PieChart is
            ' only announced at the end of CreatePieChart.
            LineChart = Nothing
            PieChart = Nothing
            CreatePieChart()
        End Sub

#End Region

#Region "Create Chart Series"

        ''' <summary>
        ''' Builds one slice per checked top-level category from its own value plus its checked
        ''' children, then sums the same values per month from the history into
        ''' CalculatedValuesLine. Example: a checked category with expenditure 100 and checked
        ''' children of 20 and 30 (an unchecked child of 50 is ignored) gives one slice of 150. With
        ''' nothing checked, both collections stay empty and True is returned.
        ''' </summary>
        Private Function CalculateMajorCategories() As Boolean
            Try
                Dim lSelectedIds As List(Of Integer) = GetSelectedIds()
                If Not IsNothing(lSelectedIds) AndAlso lSelectedIds.Count > 0 Then
                    Dim lCategoriesValues As System.Collections.ObjectModel.ObservableCollection(Of Category)
                    If ShowYearValues Then
                        ' Year totals come from the ProgramInfo default indexer and month totals
                        ' from TotalKategorienValuesForMonat; both receive the private/global
                        ' choice.
                        lCategoriesValues = ProgramInfo(ShowPrivateValues)
                    Else
                        lCategoriesValues = ProgramInfo.TotalKategorienValuesForMonat(ShowPrivateValues)
                    End If

                    'Die Werte für das Kuchendiagramm berechnen
                    For Each lCategory In lCategoriesValues
                        ' The parent itself must be checked: a checked child under an unchecked
                        ' parent adds nothing to the pie.
                        If lSelectedIds.Contains(lCategory.ID) Then
                            'Berücksichtigt wird nur eine Kategorie, wenn auch eine der Unterkategorien berücksichtigt werden soll
                            Dim lTmpChildCategory As Category = New Category With {.ID = lCategory.ID, .Name = lCategory.Name, .Expenditure = lCategory.Expenditure, .Revenue = lCategory.Revenue}
                            For Each lChildCategory In lCategory.Children
                                If lSelectedIds.Contains(lChildCategory.ID) Then
                                    With lTmpChildCategory
                                        .Expenditure = CDec(.Expenditure + lChildCategory.Expenditure)
                                        .Revenue = CDec(.Revenue + lChildCategory.Revenue)
                                    End With
                                End If
                            Next

                            'Nur die Werte hinzufügen welche größer 0 sind
                            If ShowRevenue Then
                                ' Totals of zero or below get no slice, which keeps empty wedges
                                ' out of the pie.
                                If lTmpChildCategory.Revenue > 0 Then CalculatedValuesPie.Add(lTmpChildCategory)
                            Else
                                If lTmpChildCategory.Expenditure > 0 Then CalculatedValuesPie.Add(lTmpChildCategory)
                            End If
                        End If
                    Next

                    'Jetzt noch die Werte für das Liniendiagramm berechnen
                    Dim lKategorienHistory As Dictionary(Of Byte, List(Of Category))
                    ' The history is keyed by month, and each month holds its own list of category
                    ' entries.
                    If ShowGlobalValues Then
                        lKategorienHistory = ProgramInfo.GlobalKategorienHistory
                    Else
                        lKategorienHistory = ProgramInfo.PrivateKategorienHistory
                    End If


                    For Each HKat In lCategoriesValues
                        If lSelectedIds.Contains(HKat.ID) Then
                            For Each LMonth In lKategorienHistory.Keys
                                ' One total per checked category and month: the category's own
                                ' history entry plus the entries of its checked children, matched
                                ' by ID. Example: in month 3, a parent entry of 40 and a checked
                                ' child entry of 10 give 50.
                                Dim lTmp As Category = New Category With {.ID = HKat.ID, .Name = HKat.Name}
                                'CategoriesvvHistory durchlaufen und entsprechende Category suchen
                                For Each Kat In lKategorienHistory(LMonth)
                                    If Kat.ID = HKat.ID Then
                                        lTmp.Expenditure = CDec(lTmp.Expenditure + Kat.Expenditure)
                                        lTmp.Revenue = CDec(lTmp.Revenue + Kat.Revenue)
                                    End If
                                    ' Stops scanning children after the first one whose ID equals
                                    ' the current history entry, so an entry is added at most
                                    ' once.
                                    For Each SubKat In HKat.Children
                                        If Kat.ID = SubKat.ID AndAlso SubKat.ParentID = HKat.ID AndAlso lSelectedIds.Contains(SubKat.ID) Then
                                            lTmp.Expenditure = CDec(lTmp.Expenditure + Kat.Expenditure)
                                            lTmp.Revenue = CDec(lTmp.Revenue + Kat.Revenue)
                                            Exit For
                                        End If
                                    Next
                                Next
                                ' The month's list is created the first time a category with a
                                ' positive ID reaches that month; later categories append to the
                                ' same list.
                                If lTmp.ID > 0 AndAlso Not CalculatedValuesLine.ContainsKey(LMonth) Then CalculatedValuesLine.Add(LMonth, New List(Of Category))
                                CalculatedValuesLine(LMonth).Add(lTmp)
                            Next
                        End If
                    Next
                End If
                Return True
            Catch ex As Exception
                ' The error is shown to the user and passed to the global handler instead of being
                ' rethrown, so the worker completes normally and a chart is still drawn from the
                ' values gathered so far.
                MsgBox(lng.GetValue("CategoriesPage", "CalculateValuesError", "Beim Berechnen der Werte ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Function [CalculateMajorCategories]", ex))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds separate slices for each checked category and each checked child, using the
        ''' child's FullName as the label. Each slice carries only the shown field, revenue or
        ''' expenditure, and is added only when that amount is above zero. For the line chart, the
        ''' whole history dictionary of the chosen scope is taken over as it is.
        ''' </summary>
        Private Function CalculateSubCategories() As Boolean
            Try

                Dim lSelectedIds As List(Of Integer) = GetSelectedIds()
                If Not IsNothing(lSelectedIds) AndAlso lSelectedIds.Count > 0 Then
                    Dim lCategoriesValues As System.Collections.ObjectModel.ObservableCollection(Of Category)
                    If ShowYearValues Then
                        lCategoriesValues = ProgramInfo(ShowPrivateValues)
                    Else
                        lCategoriesValues = ProgramInfo.TotalKategorienValuesForMonat(ShowPrivateValues)
                    End If

                    'Die Werte für das Kuchendiagramm berechnen
                    For Each lCategory In lCategoriesValues
                        ' Children are only visited when their parent is checked, so a checked
                        ' child under an unchecked parent gets no slice.
                        If lSelectedIds.Contains(lCategory.ID) Then

                            'Die Kategorie selbst zählt nur, wenn sie berücksichtigt werden soll
                            If ShowRevenue AndAlso lCategory.Revenue > 0 Then
                                CalculatedValuesPie.Add(New Category With {.ID = lCategory.ID, .Name = lCategory.Name, .Revenue = lCategory.Revenue})
                            End If
                            If ShowExpenditure AndAlso lCategory.Expenditure > 0 Then
                                CalculatedValuesPie.Add(New Category With {.ID = lCategory.ID, .Name = lCategory.Name, .Expenditure = lCategory.Expenditure})
                            End If

                            'Nun noch alle Unterkategorien durchgehen und prüfen ob eine berücksichtigt werden soll
                            For Each lChildCategory In lCategory.Children
                                If lSelectedIds.Contains(lChildCategory.ID) Then
                                    If ShowRevenue AndAlso lChildCategory.Revenue > 0 Then
                                        CalculatedValuesPie.Add(New Category With {.ID = lChildCategory.ID, .Name = lChildCategory.FullName, .Revenue = lChildCategory.Revenue})
                                    End If
                                    If ShowExpenditure AndAlso lChildCategory.Expenditure > 0 Then
                                        CalculatedValuesPie.Add(New Category With {.ID = lChildCategory.ID, .Name = lChildCategory.FullName, .Expenditure = lChildCategory.Expenditure})
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

                'Jetzt noch die Werte für das Liniendiagramm berechnen
                If ShowGlobalValues Then
                    ' This assignment sits outside the selection check, so the line data is set
                    ' even when no category is checked.
                    CalculatedValuesLine = ProgramInfo.GlobalKategorienHistory
                Else
                    CalculatedValuesLine = ProgramInfo.PrivateKategorienHistory
                End If

                Return True
            Catch ex As Exception
                MsgBox(lng.GetValue("CategoriesPage", "CalculateValuesError", "Beim Berechnen der Werte ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Function [CalculateSubCategories]", ex))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Walks the tree depth first and collects the integer Tag of every checked item at any
        ''' level; a checked child is listed even if its parent is not. Without an argument it
        ''' starts at TrvCategories. Errors show a message and are rethrown wrapped, so the calling
        ''' function's handler reports them too.
        ''' </summary>
        Private Function GetSelectedIds(Optional ByVal ParentNode As CustomTypes.ObservableCollection(Of ViewModel.Control.TreeItem) = Nothing) As List(Of Integer)
            Try
                Dim lTmpList As List(Of Integer) = New List(Of Integer)

                If IsNothing(ParentNode) Then ParentNode = TrvCategories

                For Each lChild In ParentNode
                    ' The Tag holds the category ID as a string, set by CreateTrvCategories.
                    If lChild.IsChecked Then lTmpList.Add(CInt(lChild.Tag))
                    If lChild.Children.Count > 0 Then lTmpList.AddRange(GetSelectedIds(lChild.Children))
                Next

                Return lTmpList
            Catch ex As Exception
                MsgBox(lng.GetValue("CategoriesPage", "GetSelectedIdsError", "Beim Ermitteln der markierten Kategorien ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                Throw New Exception("Function[GetSelectedIds]", ex)
            End Try
        End Function

#End Region

#Region "CreateCharts"

        ''' <summary>
        ''' Binds the pie series to CalculatedValuesPie by property name, so Category must offer
        ''' Revenue, Expenditure, their label-text properties and Name. Name is mapped to both the
        ''' axis label and the Tag, and PieChartItemClicked later matches line series by that Tag.
        ''' The title shows the sum of the plotted field: slices of 150 and 50 give the formatted
        ''' amount 200.
        ''' </summary>
        Private Sub CreatePieChart()
            Dim lDataSerie As DataSeries = New DataSeries With {.RenderAs = RenderAs.Pie}

            With lDataSerie
                .DataSource = CalculatedValuesPie
                If ShowRevenue Then
                    .DataMappings.Add(New DataMapping With {.MemberName = "YValue", .Path = "Revenue"})
                    .DataMappings.Add(New DataMapping With {.MemberName = "LabelText", .Path = "RevenueLabelText"})
                Else
                    .DataMappings.Add(New DataMapping With {.MemberName = "YValue", .Path = "Expenditure"})
                    .DataMappings.Add(New DataMapping With {.MemberName = "LabelText", .Path = "ExpenditureLabelText"})
                End If
                .DataMappings.Add(New DataMapping With {.MemberName = "AxisXLabel", .Path = "Name"})
                .DataMappings.Add(New DataMapping With {.MemberName = "Tag", .Path = "Name"})
                .RenderAs = RenderAs.Pie
                .LabelText = "#AxisXLabel, #YValue"
                ' The label font size is bound by path here, while CreateLineChart copies the
                ' current setting value once.
                .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
            End With

            'Die Summe aus den angezeigten Werten ermitteln
            Dim lSumme As Decimal = 0
            For Each lCat In CalculatedValuesPie
                If ShowRevenue Then
                    lSumme += lCat.Revenue
                Else
                    lSumme += lCat.Expenditure
                End If
            Next

            ' Every slice click goes to PieChartItemClicked, which expects the clicked DataPoint
            ' as sender.
            AddHandler lDataSerie.MouseLeftButtonDown, AddressOf PieChartItemClicked

            PieChart = New Visifire.Charts.Chart
            With PieChart
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.example"
                .WatermarkText = "by SybeTro"
                .Margin = New Thickness(10)
                .BorderThickness = New Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = False
                .CornerRadius = New CornerRadius(2)
                .Effect = New DropShadowEffect With {.BlurRadius = 10, .ShadowDepth = 3, .Color = Converter.HexCodeToColor.FromHTML("#A8A8A6")}
                .View3D = True
                .Theme = "Theme2"
                ' Animation follows the program setting as it stands when the chart is created.
                .AnimationEnabled = ProgramSetting.AnimateCharts
                .AnimatedUpdate = True

                Dim lChartTitle As String
                If Not ShowRevenue Then
                    lChartTitle = lng.GetValue("CategoriesPage", "ChartTitleExp", "Gesamtausgaben")
                Else
                    lChartTitle = lng.GetValue("CategoriesPage", "ChartTitleRev", "Gesamteinnahmen")
                End If

                .Titles.Add(New Title With {.Text = lChartTitle & " " & FormatCurrency(lSumme)})
                .Series.Add(lDataSerie)
            End With
            OnPropertyChanged("PieChart")
            ' Raised only after PieChart has been announced, so listeners already see the new
            ' chart.
            RaiseEvent AnimateChartContainer(Me, New CustomTypes.EventArgs(True))

            'Den Inhalt des Liniendiagramm wieder leeren
            LineChart = Nothing
        End Sub

        ''' <summary>
        ''' Wraps the given series in a new chart with the same look as the pie chart and a Y axis
        ''' prefixed with the currency sign. Each series gets the current ChartValueFontSize as a
        ''' fixed value, so a later setting change shows only on the next rebuild.
        ''' </summary>
        Private Function CreateLineChart(ByVal Series As DataSeriesCollection) As Visifire.Charts.Chart
            Dim lChart As Visifire.Charts.Chart = New Visifire.Charts.Chart
            With lChart
                .IndicatorEnabled = True
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.example"
                .WatermarkText = "by SybeTro"
                .Margin = New Thickness(10)
                .BorderThickness = New Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = False
                .CornerRadius = New CornerRadius(2)
                .Effect = New DropShadowEffect With {.BlurRadius = 10, .ShadowDepth = 3, .Color = Converter.HexCodeToColor.FromHTML("#A8A8A6")}
                .AnimationEnabled = ProgramSetting.AnimateCharts
                .AnimatedUpdate = True
                .AxesY.Add(New Axis With {.Prefix = Common.CurrencySigns})

                For Each lSerie As DataSeries In Series
                    lSerie.LabelFontSize = ProgramSetting.ChartValueFontSize
                    .Series.Add(lSerie)
                Next
            End With

            Return lChart
        End Function

#End Region

#End Region

#Region "Events"
        ''' <summary>
        ''' Toggles the clicked category in the line chart: an exploded slice marks a category whose
        ''' series is shown, so clicking a non-exploded slice adds a series and clicking an exploded
        ''' one removes it. The chart is rebuilt each time from copies of the other existing series
        ''' plus, when adding, a new series of up to twelve monthly points. When the last series
        ''' goes, the line chart is set to Nothing and the container event is raised with True.
        ''' </summary>
        Private Sub PieChartItemClicked(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            ' Raised with False before the first series appears, that is, when the line chart is
            ' absent or has no series.
            If IsNothing(LineChart) OrElse LineChart.Series.Count = 0 Then RaiseEvent AnimateChartContainer(Me, New CustomTypes.EventArgs(False))

            Dim lDataPoint As DataPoint = TryCast(sender, DataPoint)
            If IsNothing(lDataPoint) Then Exit Sub

            'Erst alle vorhandenen Kategorien durchlaufen und nicht includierte hinzufügen
            Dim lNewSeries As New DataSeriesCollection
            If Not IsNothing(LineChart) Then
                For Each lDataSerie As DataSeries In LineChart.Series
                    ' Series are matched to slices by Tag, ignoring case. The clicked category's
                    ' old series is always left out here, so an added series never appears twice.
                    If lDataPoint.Tag.ToString.ToLower <> lDataSerie.Tag.ToString.ToLower Then lNewSeries.Add(CopyDataSeries(lDataSerie))
                Next
            End If

            'Nun prüfen ob der Kategorie ein WErt zugerdnet ist
            If Not IsNothing(CalculatedValuesLine) AndAlso CalculatedValuesLine.Count > 0 AndAlso lDataPoint.Exploded = False Then

                Dim lTmpSerie As DataSeries
                lTmpSerie = New DataSeries
                lTmpSerie.Tag = CStr(lDataPoint.Tag)
                lTmpSerie.Name = CStr(lDataPoint.Tag)
                lTmpSerie.LegendText = CStr(lDataPoint.Tag)
                lTmpSerie.RenderAs = RenderAs.Line
                lTmpSerie.Color = lDataPoint.Color

                ' The counter is a Byte to match the dictionary's key type. A month missing from
                ' CalculatedValuesLine adds no point, so the line can have fewer than twelve
                ' points. A month that is present but lacks the category gets a point of zero.
                For I As Byte = 1 To 12
                    Dim NewDataPoint As New DataPoint
                    NewDataPoint.AxisXLabel = Common.GetMonthName(I)
                    NewDataPoint.YValue = 0

                    If CalculatedValuesLine.ContainsKey(I) Then
                        For Each Kat In CalculatedValuesLine.Item(I)
                            With NewDataPoint
                                ' Matched by the ID of the Category bound to the slice; in
                                ' sub-category mode this is the ID of that slice's parent or
                                ' child.
                                If Kat.ID = CType(lDataPoint.DataContext, Category).ID Then
                                    .LegendText = Kat.Name
                                    ' Example: with expenditure shown and an entry of 75.5, the
                                    ' point gets Y 75.5 and a tooltip of the name followed by the
                                    ' formatted amount in parentheses.
                                    .ToolTipText = Kat.Name & " (" & FormatCurrency(CDbl(If(ShowRevenue, Kat.Revenue, Kat.Expenditure))) & ")"
                                    .YValue = CDbl(If(ShowRevenue, Kat.Revenue, Kat.Expenditure))
                                End If
                            End With
                        Next
                        lTmpSerie.DataPoints.Add(NewDataPoint)
                    Else
                        Continue For
                    End If
                Next
                lNewSeries.Add(lTmpSerie)
            End If

            'Neue Series aufgrund der neu selektierten Elemente erstellen
            LineChart = CreateLineChart(lNewSeries)
            ' Toggled after the rebuild, so the next click on this slice takes the opposite
            ' branch.
            lDataPoint.Exploded = Not lDataPoint.Exploded

            If lNewSeries.Count <= 0 Then
                LineChart = Nothing
                RaiseEvent AnimateChartContainer(Me, New CustomTypes.EventArgs(True))
            End If
        End Sub

        ''' <summary>
        ''' Creates a new line series carrying the legend text, Tag and color, plus each point's
        ''' label, value and tooltip; the series Name and the per-point LegendText are not carried
        ''' over.
        ''' </summary>
        Private Function CopyDataSeries(ByVal DataSeries As DataSeries) As DataSeries
            Dim NewDataSeries As DataSeries = New DataSeries
            With NewDataSeries
                .LegendText = DataSeries.LegendText
                .Tag = DataSeries.Tag
                .RenderAs = RenderAs.Line
                .Color = DataSeries.Color
                For Each LDataPoint As DataPoint In DataSeries.DataPoints
                    Dim NDataPoint As New DataPoint
                    With NDataPoint
                        .AxisXLabel = LDataPoint.AxisXLabel
                        .YValue = LDataPoint.YValue
                        .ToolTipText = LDataPoint.ToolTipText
                    End With
                    NewDataSeries.DataPoints.Add(NDataPoint)
                Next
            End With

            Return NewDataSeries
        End Function
#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Rebuilds the tree from ProgramInfo.Categories and keeps the check state of items that
        ''' existed before, looked up by Tag in a snapshot of the old tree. New categories and
        ''' children start checked, and each rebuilt parent starts collapsed. The SyncLock is taken
        ''' on the collection itself.
        ''' </summary>
        Private Sub CreateTrvCategories()
            SyncLock _TrvCategories
                ' The snapshot must be taken before Clear, because the lookups below need the old
                ' items.
                Dim lTmpTreeItems As List(Of TreeItem) = _TrvCategories.ToList
                _TrvCategories.Clear()

                For Each lCategory In ProgramInfo.Categories
                    Dim lTmpTreeItem As TreeItem = Nothing
                    lTmpTreeItems.ForEach(Sub(lTreeItem)
                                              ' Each old root is searched for the category ID; if
                                              ' several items match, the last one found wins.
                                              Dim lFoundItem As TreeItem = lTreeItem.Find("Tag", lCategory.ID.ToString, True)
                                              If Not IsNothing(lFoundItem) Then lTmpTreeItem = lFoundItem
                                          End Sub)
                    ' Added as checked, then set to the old state on the next line when a match
                    ' was found.
                    _TrvCategories.Add(New TreeItem(lCategory.Name) With {.IsChecked = True, .Tag = lCategory.ID.ToString, .IsExpanded = False})

                    If Not IsNothing(lTmpTreeItem) Then _TrvCategories.Last.IsChecked = lTmpTreeItem.IsChecked

                    For Each lChild In lCategory.Children
                        Dim lTmpItem As TreeItem = Nothing
                        lTmpTreeItems.ForEach(Sub(lTreeItem)
                                                  Dim lFoundItem As TreeItem = lTreeItem.Find("Tag", lChild.ID.ToString, True)
                                                  If Not IsNothing(lFoundItem) Then lTmpItem = lFoundItem
                                              End Sub)
                        ' Children take the same approach inline: the old check state when found,
                        ' otherwise checked.
                        _TrvCategories.Last.Children.Add(New TreeItem(lChild.Name) With {.IsChecked = If(IsNothing(lTmpItem), True, lTmpItem.IsChecked), .Tag = lChild.ID.ToString})
                    Next
                Next
            End SyncLock
        End Sub

#End Region

#Region "Override Methods"

        ''' <summary>
        ''' Any repository update rebuilds the tree and recalculates, exactly as when the view is
        ''' shown.
        ''' </summary>
        Private Sub RepositoryWasUpdated() Handles _ProgramInfos.RepositoryUpdated
            isSwitchToView()
        End Sub

        ''' <summary>
        ''' The select-all field is reset directly, so no notification is raised and no tree item
        ''' changes; then the same calculation as the show button starts.
        ''' </summary>
        Public Overrides Sub isSwitchToView()
            CreateTrvCategories()
            _ChcSelectAll = True
            CommandFired("BtnShow")
        End Sub

#End Region

    End Class
End Namespace
