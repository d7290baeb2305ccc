' Overview page view model that shows the yearly income, expenses and remaining balance across all
' users, plus a month-by-month column chart. It listens to the shared ProgrammInfos object. When
' its GesamtEinAusWerteJahrAllUser dictionary changes, BerechneBilanz sums the per-month totals,
' publishes the three figures and a fresh BarChartContext, and then CreateBarChart builds a new
' chart bound to that collection. The chart is created on the WPF dispatcher thread because it is
' a UI element, and the BarChart property is replaced as a whole each time rather than updated.
Imports System.Collections.ObjectModel
Imports System.Windows.Media
Imports Microsoft.Practices.Unity
Imports Finanzmanager.PrivateTypes.[Class]

Namespace Finanzmanager.ViewModel.Usercontrols
    Public Class OverviewPage : Inherits WorkspaceBase

#Region "Attributes"
        ''' <summary>
        ''' Declaring the shared ProgrammInfos instance WithEvents is what routes its
        ''' PropertyChanged events to ProgrammInfos_PropertyChanged below.
        ''' </summary>
        WithEvents _ProgrammInfos As ProgrammInfos = ProgrammInfos
#End Region

#Region "Properties"
        Private _Jahresrest As Decimal = 0
        Public Property Jahresrest As Decimal
            Get
                Return Me._Jahresrest
            End Get
            Set(ByVal value As Decimal)
                ' Also notifies JahresrestColor, since that brush is derived from this value and
                ' has no setter of its own.
                Me._Jahresrest = value
                Me.OnPropertyChanged(NameOf(Jahresrest))
                Me.OnPropertyChanged(NameOf(JahresrestColor))
            End Set
        End Property
        Public ReadOnly Property JahresrestColor As SolidColorBrush
            Get
                ' Zero counts as positive: 0 gives green, while -0.01 gives dark red. A new brush
                ' is created on every read.
                Return (If(Me.Jahresrest >= 0, New SolidColorBrush(Colors.Green), New SolidColorBrush(Colors.DarkRed)))
            End Get
        End Property
        Private _Gesamtausgaben As Decimal = 0
        Public Property Gesamtausgaben As Decimal
            Get
                Return _Gesamtausgaben
            End Get
            Set(ByVal value As Decimal)
                _Gesamtausgaben = value
                Me.OnPropertyChanged(NameOf(Gesamtausgaben))
            End Set
        End Property
        Private _Gesamteinnahmen As Decimal = 0
        Public Property Gesamteinnahmen As Decimal
            Get
                Return _Gesamteinnahmen
            End Get
            Set(ByVal value As Decimal)
                _Gesamteinnahmen = value
                Me.OnPropertyChanged(NameOf(Gesamteinnahmen))
            End Set
        End Property
        ''' <summary>
        ''' Both chart series use this collection as their DataSource, so it must be assigned before
        ''' CreateBarChart runs.
        ''' </summary>
        Private _BarChartContext As New ObservableCollection(Of BarChartRecord)
        Public Property BarChartContext As ObservableCollection(Of BarChartRecord)
            Get
                Return Me._BarChartContext
            End Get
            Set(ByVal value As ObservableCollection(Of BarChartRecord))
                ' Replacing the whole collection raises PropertyChanged for bindings; existing
                ' chart series keep the old instance until CreateBarChart rebuilds them.
                Me._BarChartContext = value
                Me.OnPropertyChanged(NameOf(BarChartContext))
            End Set
        End Property
        Private _BarChart As Visifire.Charts.Chart
        Public Property BarChart() As Visifire.Charts.Chart
            Get
                Return Me._BarChart
            End Get
            Set(ByVal value As Visifire.Charts.Chart)
                Me._BarChart = value
                Me.OnPropertyChanged(NameOf(BarChart))
            End Set
        End Property
#End Region

#Region "Constructor"
        Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
            MyBase.New(Container, Name)
        End Sub
#End Region

#Region "Event functions"
        ''' <summary>
        ''' Other ProgrammInfos properties are ignored; only a change of the yearly per-month totals
        ''' triggers a recalculation.
        ''' </summary>
        Private Sub ProgrammInfos_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) _
            Handles _ProgrammInfos.PropertyChanged
            Select Case e.PropertyName
                Case NameOf(_ProgrammInfos.GesamtEinAusWerteJahrAllUser)
                    Me.BerechneBilanz()
            End Select
        End Sub
        ''' <summary>
        ''' Walks the months in the dictionary's key order, adding each month's income and expenses
        ''' into a running MonthTotal and creating one BarChartRecord per month. For example, months
        ''' 1 and 2 with income 100 and 50 and expenses 30 and 80 give Gesamteinnahmen 150 and
        ''' Gesamtausgaben 110. Jahresrest takes the running total's Verbleibend value. An empty
        ''' dictionary publishes the totals of a freshly created MonthTotal and an empty collection.
        ''' </summary>
        Private Sub BerechneBilanz()
            Dim MonthTotal As New MonthTotal
            Dim itemsSource As New ObservableCollection(Of BarChartRecord)
            Dim monthTotalVerwalten As MonthTotal
            For Each Monat As Byte In ProgrammInfos.GesamtEinAusWerteJahrAllUser.Keys
                monthTotalVerwalten = ProgrammInfos.GesamtEinAusWerteJahrAllUser(Monat)
                MonthTotal.Ausgaben += monthTotalVerwalten.Ausgaben
                MonthTotal.Einnahmen += monthTotalVerwalten.Einnahmen
                itemsSource.Add(New BarChartRecord With {.Einnahmen = monthTotalVerwalten.Einnahmen,
                                                         .Ausgaben = monthTotalVerwalten.Ausgaben,
                                                         .Monat = Monat})
            Next
            Me.Gesamtausgaben = MonthTotal.Ausgaben
            Me.Gesamteinnahmen = MonthTotal.Einnahmen
            Me.Jahresrest = MonthTotal.Verbleibend
            Me.BarChartContext = itemsSource
            ' The PropertyChanged event may arrive on a background thread, but chart controls must
            ' be built on the UI thread. So the call is marshalled with a blocking
            ' Dispatcher.Invoke, or made directly when already on that thread.
            If Not Windows.Application.Current.Dispatcher.Thread.
                Equals(System.Threading.Thread.CurrentThread) Then
                Dim invoke As New CreateBarChartDelegate(AddressOf CreateBarChart)
                Windows.Application.Current.Dispatcher.Invoke(invoke)
            Else
                Me.CreateBarChart()
            End If
        End Sub
        ''' <summary>
        ''' Builds a new chart with two series over the same BarChartContext: income as plain
        ''' columns and expenses as stacked columns, both on the primary Y axis. Each DataMapping
        ''' copies a BarChartRecord property (Path) onto a data point member (MemberName), for
        ''' example Einnahmen onto YValue and Monatsname onto the X axis label.
        ''' </summary>
        Private Sub CreateBarChart()
            Dim chart As New Visifire.Charts.Chart()
            Dim dsEinnahmen As New Visifire.Charts.DataSeries()
            Dim dsAusgaben As New Visifire.Charts.DataSeries()
            With dsEinnahmen
                .RenderAs = Visifire.Charts.RenderAs.Column
                .AxisYType = Visifire.Charts.AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LableRevenue", "Einnahmen")
                ' The tooltip shows the month label and the value, followed by the trimmed
                ' currency symbol.
                .ToolTipText = "#AxisXLabel, #YValue" & Funktionen.Allgemeines.Währungszeichen.Trim()
                .Color = New SolidColorBrush(Colors.LimeGreen)
                .DataSource = Me.BarChartContext
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Tag",
                                                                          .Path = "Monat"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Name",
                                                                          .Path = "Monatsname"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "YValue",
                                                                          .Path = "Einnahmen"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "AxisXLabel",
                                                                          .Path = "Monatsname"})
                ' Whether a value label is shown is decided per record by isLabelEinnahmenEnabled;
                ' the expense series uses isLabelAusgabenEnabled, while both series share
                ' LabelText.
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelEnabled",
                                                                          .Path = "isLabelEinnahmenEnabled"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelText",
                                                                          .Path = "LabelText"})
            End With

            With dsAusgaben
                .RenderAs = Visifire.Charts.RenderAs.StackedColumn
                .AxisYType = Visifire.Charts.AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben")
                .ToolTipText = "#AxisXLabel, #YValue" & Funktionen.Allgemeines.Währungszeichen.Trim()
                .Color = New SolidColorBrush(Colors.IndianRed)
                .DataSource = Me.BarChartContext
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Tag",
                                                                          .Path = "Monat"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Name",
                                                                          .Path = "Monatsname"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "YValue",
                                                                          .Path = "Ausgaben"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "AxisXLabel",
                                                                          .Path = "Monatsname"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelEnabled",
                                                                          .Path = "isLabelAusgabenEnabled"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelText",
                                                                          .Path = "LabelText"})
            End With

            With chart
                ' The chart's watermark is switched on, using the text and target set on the next
                ' lines.
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.example"
                .WatermarkText = "by SybeTro"
                .Titles.Add(New Visifire.Charts.Title() With {.Text = ""})
                .Margin = New Windows.Thickness(10)
                .BorderThickness = New Windows.Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = True
                .View3D = False
                .Theme = "Theme1"
                ' Animation follows the AnimateCharts value in Repository.Settings.
                .AnimationEnabled = Repository.Settings.AnimateCharts
                .AnimatedUpdate = True
                .AxesY.Add(New Visifire.Charts.Axis() With {.AxisType = Visifire.Charts.AxisTypes.Primary,
                                                            .Title = "",
                                                            .Grids = New Visifire.Charts.ChartGridCollection() From
                                                      {
                                                         New Visifire.Charts.ChartGrid() _
                                                         With {.InterlacedColor = New SolidColorBrush(Funktionen.ConvertHTMLColor.FromHTML("#f5f9fa"))}
                                                     }
                                                 })
                .Series.Add(dsEinnahmen)
                .Series.Add(dsAusgaben)
            End With
            ' Assigning the property raises PropertyChanged, so the view swaps in the new chart.
            Me.BarChart = chart
        End Sub
        Public Overrides Sub isSwitchToView()
        End Sub
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Parameterless delegate type needed to pass CreateBarChart to Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub CreateBarChartDelegate()
#End Region

End Class
End Namespace
