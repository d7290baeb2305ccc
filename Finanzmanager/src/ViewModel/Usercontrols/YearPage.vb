' Builds the yearly overview of bookings for the selected year. Monthly revenue and expenditure
' come either from the current user alone or also from every other user who does not hide their
' data; they are summed into yearly totals and a per-month collection, from which a Visifire
' column chart is built. Switching to the view, a change of BookingsOfYear, or toggling
' ShowGlobalValues all lead to CalculateBalance. CalculateBalance loads on a background task
' through CalculateMonthValues and then queues CreateBarChart on the UI dispatcher. _DisplayedYear
' is the shared guard: a reload happens only when it differs from the selected year, so setting it
' to 0 forces one.
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports Microsoft.Practices.Unity
Imports Visifire.Commons
Imports Visifire.Charts
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.ViewModel.Control

Namespace Finanzmanager.ViewModel.Usercontrols
    ''' <summary>
    ''' The Handles clause on ProgramInfos_PropertyChanged requires _ProgramInfos to be a WithEvents
    ''' field, which is not declared in this class.
    ''' </summary>
    Public Class YearPage
        Inherits WorkspaceBase

#Region "Fields"
        Private _AmountRemaining As Decimal = 0D
        Private _TotalExpenditure As Decimal = 0D
        Private _TotalRevenue As Decimal = 0D
        Private _BarChartContext As New ObjectModel.ObservableCollection(Of BarChartBooking)
        Private _BarChart As Chart
        ''' <summary>
        ''' Year whose data was last requested for loading. 0 means nothing valid is loaded, because
        ''' CalculateBalance reloads whenever this differs from ProgramInfo.SelectedYear.
        ''' </summary>
        Private _DisplayedYear As Integer = 0
        Private _ShowGlobalValues As Boolean = False
        Private _ShowMyValues As Boolean
#End Region


#Region "Properties"
        Public Property AmountRemaining As Decimal
            Get
                Return _AmountRemaining
            End Get
            Set(value As Decimal)
                _AmountRemaining = value
                OnPropertyChanged("AmountRemaining")
            End Set
        End Property
        Public Property TotalExpenditure As Decimal
            Get
                Return _TotalExpenditure
            End Get
            Set(value As Decimal)
                _TotalExpenditure = value
                OnPropertyChanged("TotalExpenditure")
            End Set
        End Property
        Public Property TotalRevenue As Decimal
            Get
                Return _TotalRevenue
            End Get
            Set(value As Decimal)
                _TotalRevenue = value
                OnPropertyChanged("TotalRevenue")
            End Set
        End Property
        Public Property BarChartContext As ObjectModel.ObservableCollection(Of BarChartBooking)
            Get
                Return _BarChartContext
            End Get
            Set(value As ObjectModel.ObservableCollection(Of BarChartBooking))
                _BarChartContext = value
                OnPropertyChanged("BarChartContext")
            End Set
        End Property
        Public Property BarChart As Chart
            Get
                Return _BarChart
            End Get
            Set(value As Chart)
                _BarChart = value
                OnPropertyChanged("BarChart")
            End Set
        End Property
        Public Property ShowGlobalValues As Boolean
            Get
                Return _ShowGlobalValues
            End Get
            Set(value As Boolean)
                ' Clears the displayed year so CalculateBalance reloads with the new setting.
                _ShowGlobalValues = value
                _DisplayedYear = 0
                CalculateBalance()
            End Set
        End Property
        Public Property ShowMyValues As Boolean
            Get
                Return _ShowMyValues
            End Get
            Set(value As Boolean)
                _ShowMyValues = value
            End Set
        End Property
        ''' <summary>
        ''' Average monthly expenditure over active months only. All months are summed, but the sum
        ''' is divided only by the months that have any revenue or expenditure. Example: Jan
        ''' expenditure 300, Feb 500, Mar revenue 100 only, the rest empty gives 800 / 3 = 266.67,
        ''' which Math.Round makes 267.
        ''' </summary>
        Private ReadOnly Property ExpenditureTrendlineValue As Double
            Get
                If BarChartContext.Count <= 0 Then Return 0
                Dim MonthExpenditureSum As Double = 0
                Dim MonthCount As Integer

                BarChartContext.ToList.ForEach(Sub(lValue)
                                                   MonthExpenditureSum += lValue.Expenditure
                                               End Sub)

                ' Months with neither revenue nor expenditure are left out of the count, so empty
                ' months do not pull the average down.
                MonthCount = BarChartContext.Where(Function(lvalue) lvalue.Expenditure > 0 OrElse lvalue.Revenue > 0).Count

                ' Without this guard the Double division would yield NaN when every month is
                ' empty.
                If MonthCount = 0 Then Return 0
                Return Math.Round(MonthExpenditureSum / MonthCount)
            End Get
        End Property
        ''' <summary>
        ''' Same rule as ExpenditureTrendlineValue, applied to revenue: the revenue sum divided by
        ''' the number of months with any booking value.
        ''' </summary>
        Private ReadOnly Property RevenueTrendlineValue As Double
            Get
                If BarChartContext.Count <= 0 Then Return 0
                Dim MonthExpenditureRevenue As Double = 0
                Dim MonthCount As Integer

                BarChartContext.ToList.ForEach(Sub(lValue)
                                                   MonthExpenditureRevenue += lValue.Revenue
                                               End Sub)
                MonthCount = BarChartContext.Where(Function(lvalue) lvalue.Expenditure > 0 OrElse lvalue.Revenue > 0).Count
                If MonthCount = 0 Then Return 0
                Return Math.Round(MonthExpenditureRevenue / MonthCount)
            End Get
        End Property
#End Region


#Region "Constructor"
        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
            ' This field is only stored here; nothing else in this class reads it.
            Me.ShowMyValues = True
        End Sub
#End Region


#Region "EventHandling"
        Private Sub ProgramInfos_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ProgramInfos.PropertyChanged
            Select Case e.PropertyName
                Case "BookingsOfYear"
                    ' The year may be unchanged while its bookings changed, so the guard is
                    ' cleared to force CalculateBalance to reload.
                    _DisplayedYear = 0
                    CalculateBalance()
            End Select
        End Sub
#End Region


#Region "Methods"
        Private Sub CalculateBalance()
            ' Returns without work when the selected year is already displayed, so repeated view
            ' switches do not query the database again.
            If _DisplayedYear <> ProgramInfo.SelectedYear Then
                ' Set before the task starts, so a second call during loading sees the same year
                ' and does not start another load.
                _DisplayedYear = ProgramInfo.SelectedYear
                Task.Factory.StartNew(Sub()
                                          Dim LoadedTotal As New MonthTotal
                                          Dim LoadedBarChartBookings As New ObjectModel.ObservableCollection(Of BarChartBooking)
                                          ' Runs on a worker thread and reads ShowGlobalValues at
                                          ' the moment the task executes.
                                          Dim MonthTotals As Dictionary(Of Byte, MonthTotal) = CalculateMonthValues(ShowGlobalValues)
                                          ' An empty result is what CalculateMonthValues returns
                                          ' after an error. Resetting the guard lets the next call
                                          ' retry; this pass still writes zero totals and an empty
                                          ' collection.
                                          If MonthTotals.Count = 0 Then _DisplayedYear = 0

                                          For Each MonthValue In MonthTotals.Keys
                                              Dim MonthData As MonthTotal = MonthTotals.Item(MonthValue)

                                              LoadedTotal.Expenditure += MonthData.Expenditure
                                              LoadedTotal.Revenue += MonthData.Revenue
                                              ' Each month becomes one chart entry, added in the
                                              ' dictionary's enumeration order and keyed by its
                                              ' month number.
                                              LoadedBarChartBookings.Add(New BarChartBooking With {.Revenue = MonthData.Revenue, .Expenditure = MonthData.Expenditure, .Month = MonthValue})

                                          Next

                                          ' These setters run on the worker thread, so their
                                          ' PropertyChanged notifications are raised there.
                                          TotalExpenditure = LoadedTotal.Expenditure
                                          TotalRevenue = LoadedTotal.Revenue
                                          AmountRemaining = LoadedTotal.Remaining
                                          ' The whole collection is replaced instead of edited, so
                                          ' the series built afterwards bind to the freshly loaded
                                          ' instance.
                                          BarChartContext = LoadedBarChartBookings

                                          ' Chart objects are WPF elements and must be created on
                                          ' the UI thread. BeginInvoke queues CreateBarChart there
                                          ' without waiting for it.
                                          Application.Current.Dispatcher.BeginInvoke(Sub() CreateBarChart())
                                      End Sub)
            End If
        End Sub
        ''' <summary>
        ''' Builds a completely new chart from the current BarChartContext on every call. Assigning
        ''' it to BarChart raises the change notification that lets the view swap it in.
        ''' </summary>
        Private Sub CreateBarChart()
            Dim newChart As New Chart

            Dim Serie1 As New DataSeries
            Dim Serie2 As New DataSeries

            ' Revenue is drawn as a plain column; the per-point label text comes from
            ' RemainingLabelText, the same path the expenditure series maps.
            With Serie1
                .RenderAs = RenderAs.Column
                .AxisYType = AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LableRevenue", "Revenue")
                .Color = New SolidColorBrush(ColorConverter.ConvertFromString("#51A936"))
                .RadiusX = New CornerRadius(6)
                .RadiusY = New CornerRadius(6)
                .Bevel = False
                .DataSource = BarChartContext
                .DataMappings.Add(New DataMapping With {.MemberName = "Tag", .Path = "Month"})
                .DataMappings.Add(New DataMapping With {.MemberName = "Name", .Path = "MonthName"})
                .DataMappings.Add(New DataMapping With {.MemberName = "YValue", .Path = "Revenue"})
                .DataMappings.Add(New DataMapping With {.MemberName = "AxisXLabel", .Path = "MonthName"})
                .DataMappings.Add(New DataMapping With {.MemberName = "LabelEnabled", .Path = "ShowRevenueLabel"})
                .DataMappings.Add(New DataMapping With {.MemberName = "LabelText", .Path = "RemainingLabelText"})
                .DataMappings.Add(New DataMapping With {.MemberName = "ToolTipText", .Path = "RevenueLabelText"})
                ' String-path binding, so the font size follows ProgramSetting on the series' data
                ' context.
                .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
            End With

            ' Expenditure uses StackedColumn, with its Y values mapped from each entry's
            ' Expenditure.
            With Serie2
                .RenderAs = RenderAs.StackedColumn
                .AxisYType = AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben")
                ' Visifire placeholders: each point's tooltip shows its axis label and Y value
                ' followed by the trimmed currency sign. A per-point ToolTipText mapping is also
                ' added below.
                .ToolTipText = "#AxisXLabel, #YValue" & CurrencySigns.Trim
                .Color = New SolidColorBrush(ColorConverter.ConvertFromString("#ba3a36"))
                .RadiusX = New CornerRadius(6)
                .RadiusY = New CornerRadius(6)
                .Bevel = False
                .DataSource = BarChartContext
                .DataMappings.Add(New DataMapping With {.MemberName = "Tag", .Path = "Month"})
                .DataMappings.Add(New DataMapping With {.MemberName = "Name", .Path = "MonthName"})
                .DataMappings.Add(New DataMapping With {.MemberName = "YValue", .Path = "Expenditure"})
                .DataMappings.Add(New DataMapping With {.MemberName = "AxisXLabel", .Path = "MonthName"})
                .DataMappings.Add(New DataMapping With {.MemberName = "LabelEnabled", .Path = "ShowExpenditureLabel"})
                .DataMappings.Add(New DataMapping With {.MemberName = "LabelText", .Path = "RemainingLabelText"})
                .DataMappings.Add(New DataMapping With {.MemberName = "ToolTipText", .Path = "ExpenditureLabelText"})
                .SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize")
            End With

            With newChart
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.de"
                .WatermarkText = "by SybeTro"
                .Titles.Add(New Title With {.Text = ""})
                .Margin = New Thickness(10)
                .BorderThickness = New Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = False
                .CornerRadius = New CornerRadius(2)
                .Effect = New DropShadowEffect With {.BlurRadius = 10, .ShadowDepth = 3, .Color = Converter.HexCodeToColor.FromHTML("#A8A8A6")}
                .View3D = False
                .Theme = "Theme1"
                .AnimationEnabled = ProgramSetting.AnimateCharts
                .AnimatedUpdate = True

                ' Both series declare AxisTypes.Primary, so they share this single Y axis and its
                ' interlaced grid.
                Dim LineAxsis As New Visifire.Charts.Axis With {.AxisType = AxisTypes.Primary, .Title = ""}
                LineAxsis.Grids = New Visifire.Charts.ChartGridCollection() From {New Visifire.Charts.ChartGrid() With {.InterlacedColor = New SolidColorBrush(Converter.HexCodeToColor.FromHTML("#f5f9fa"))}}

                .AxesY.Add(LineAxsis)
                .Series.Add(Serie1)
                .Series.Add(Serie2)

                ' Trend lines are horizontal lines at the per-active-month averages, computed from
                ' BarChartContext as it is when the chart is built.
                If ProgramSetting.ShowTrendLine = True Then
                    .TrendLines.Add(New TrendLine With {.Value = ExpenditureTrendlineValue, .LineColor = New SolidColorBrush(ColorConverter.ConvertFromString("#ba3a36")), .ToolTipText = "Jahresdurchschnitt: " & FormatCurrency(CStr(ExpenditureTrendlineValue)), .LineThickness = 1})
                    .TrendLines.Add(New TrendLine With {.Value = RevenueTrendlineValue, .LineColor = New SolidColorBrush(ColorConverter.ConvertFromString("#51A936")), .ToolTipText = "Jahresdurchschnitt: " & FormatCurrency(CStr(RevenueTrendlineValue)), .LineThickness = 1})
                End If
            End With

            BarChart = newChart
        End Sub
        ''' <summary>
        ''' Returns a dictionary with keys 1 to 12 holding that month's totals for the selected
        ''' year. The current user is always included. With ForAllUsers, every other user whose
        ''' HideMyData is False is added, each only once, because the current user's ID is excluded
        ''' from the loop. On any exception an empty dictionary is returned instead.
        ''' </summary>
        Private Function CalculateMonthValues(ByVal ForAllUsers As Boolean) As Dictionary(Of Byte, MonthTotal)
            Try
                Dim UserList As New List(Of Model.User) : UserList.Add(ProgramInfo.CurrentUser)
                Dim MonthTotals As New Dictionary(Of Byte, MonthTotal)
                Dim MonthWForLoop As Byte

                If ForAllUsers = True Then ProgramInfo.ProgramUser.ForEach(Sub(lUser)
                                                                               If lUser.ID <> ProgramInfo.CurrentUser.ID AndAlso lUser.HideMyData = False Then
                                                                                   UserList.Add(lUser)
                                                                               End If
                                                                           End Sub)

                For MonthWForLoop = 1 To 12
                    ' The check keeps each month key to a single entry before the totals are added
                    ' into it.
                    If MonthTotals.ContainsKey(MonthWForLoop) = False Then MonthTotals.Add(MonthWForLoop, New MonthTotal)

                    Dim RawData As New List(Of Model.Booking)

                    ' One database query per month, twelve in all, each resolved freshly from the
                    ' Unity container. ProgramInfo.BookingsOfYear is passed along to the query.
                    RawData = IUContainer.Resolve(Of Controller.Database.Content.Bookings).GetMonthContent(DatabaseInfo.Connection, ProgramInfo.SelectedYear, MonthWForLoop, UserList, ProgramInfo.BookingsOfYear)
                    Dim LoadedMonthTotal As New MonthTotal

                    For Each lvalue As Model.Booking In RawData
                        ' Offset bookings are skipped entirely and count toward no total.
                        If lvalue.IsOffsetBooking Then
                        Else
                            ' Classification uses the exact Kind strings; bookings with any other
                            ' Kind are ignored. Fixed-type bookings are added to the regular total
                            ' and also to the overall total.
                            If lvalue.Kind = "Einnahmen" Then
                                If lvalue.Type = "Fixbezüge" Then LoadedMonthTotal.RegularRevenue += lvalue.Amount
                                LoadedMonthTotal.Revenue += lvalue.Amount
                            ElseIf lvalue.Kind = "Ausgabe" Then
                                If lvalue.Type = "Fixkosten" Then LoadedMonthTotal.RegularExpenditure += lvalue.Amount
                                LoadedMonthTotal.Expenditure += lvalue.Amount
                            End If
                        End If
                    Next

                    ' The month's sums are added into the entry created above, which starts from a
                    ' new MonthTotal.
                    MonthTotals.Item(MonthWForLoop).Expenditure += LoadedMonthTotal.Expenditure
                    MonthTotals.Item(MonthWForLoop).Revenue += LoadedMonthTotal.Revenue
                    MonthTotals.Item(MonthWForLoop).RegularRevenue += LoadedMonthTotal.RegularRevenue
                    MonthTotals.Item(MonthWForLoop).RegularExpenditure += LoadedMonthTotal.RegularExpenditure
                Next


                Return MonthTotals
            Catch ex As Exception
                ' Shows a localized warning and passes the exception to the global handler. The
                ' empty dictionary returned makes CalculateBalance clear _DisplayedYear.
                MsgBox(lng.GetValue("YearPage", "ErrorReadingMonthValues", "Fehler beim Lesen der Monatswerte für das gesamte Jahr."), MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(ex)
                Return New Dictionary(Of Byte, MonthTotal)
            End Try
        End Function
        ''' <summary>
        ''' Called when the view becomes active. It reloads only if the selected year changed since
        ''' the last load or the guard was cleared.
        ''' </summary>
        Public Overrides Sub isSwitchToView()
            CalculateBalance()
        End Sub
#End Region

    End Class
End Namespace
