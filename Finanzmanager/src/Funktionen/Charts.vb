' Builds chart controls for monthly revenue and expenditure columns and for a per-category pie,
' and can render either one to a PNG file and read such a file back as a bitmap. Both builders
' assemble data series bound to the caller's collection, style the chart, and when export is
' requested force a layout pass at the requested size before ExportChartToFile renders the control
' off screen. Localized legend texts come from a repository resolved through the Unity container
' given to the constructor. Errors in either builder are shown in a message box and passed to the
' application's global handler rather than thrown to the caller.
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Practices.Unity
Imports Contracts

Namespace Finanzmanager.Funktionen
Public Class Charts

#Region "Properties"
    ''' <summary>
    ''' Container supplied at construction; the lng property resolves the language repository from
    ''' it, so it must be set before either chart builder runs.
    ''' </summary>
    Private Property IUContainer As IUnityContainer
#End Region 'Properties

#Region "Constructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal Container As IUnityContainer)
        IUContainer = Container
    End Sub 'New
#End Region 'Constructor

#Region "Private Properties"
    ''' <summary>
    ''' Resolves the repository anew from the container on every access instead of caching it.
    ''' </summary>
    Private ReadOnly Property lng As Repository.ILngRepository
        Get
            Return IUContainer.Resolve(Of Repository.ILngRepository)()
        End Get
    End Property
#End Region 'Private Properties

#Region "Public Functions"
    ''' <summary>
    ''' Erzeugt anhand der gegebenen Werte ein Balkendiagramm
    ''' </summary>
    ''' <param name="Values">Werte für die Säulen</param>
    ''' <param name="ExportAsImage">Optional als Bild exportieren</param>
    ''' <param name="ExportPath">Optional Pfad wohin der Chart gespeichert werden soll</param>
    ''' <param name="ShowToolbar">Optional Toolbar einblendbar machen</param>
    ''' <param name="ImageTitle">Optionaler Titel</param>
    ''' <param name="YAxisText">Optionaler Y Achesentext</param>
    ''' <param name="XAxisText">Optionaler X Achsentext</param>
    ''' <param name="ImageHeight">Optional die Bildhöhe</param>
    ''' <param name="ImageWidth">Optional die Bilbreite</param>
    ''' <param name="ShowTooltip">Optional Tooltip einblendbar machen</param>
    Public Function GetBarChart(ByVal Values As ObjectModel.ObservableCollection(Of PrivateTypes.[Class].BarChartRecord), Optional ByVal ExportAsImage As Boolean = False,
                Optional ByVal ExportPath As String = "", Optional ByVal ShowToolbar As Boolean = True, Optional ByVal ImageTitle As String = "",
                Optional ByVal YAxisText As String = "", Optional ByVal XAxisText As String = "", Optional ByVal ImageHeight As Double = 360,
                Optional ByVal ImageWidth As Double = 980, Optional ByVal ShowTooltip As Boolean = True) As Visifire.Charts.Chart
        Dim tmpchart As New Visifire.Charts.Chart
        Dim tmpseries2 As Visifire.Charts.DataSeries
        Dim tmpseries As Visifire.Charts.DataSeries

        ' Anything thrown inside this block, including export failures, ends in the Catch below,
        ' so the caller still receives the partly or fully built chart and never sees the
        ' exception.
        Try
            tmpseries = New Visifire.Charts.DataSeries()
            tmpseries2 = New Visifire.Charts.DataSeries()

            'EinnahmenSerie erzeugen
            With tmpseries
                ' Revenue series drawn as plain columns; the expenditure series below is a stacked
                ' column series on the same primary Y axis.
                .RenderAs = Visifire.Charts.RenderAs.Column
                .AxisYType = Visifire.Charts.AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LableRevenue", "Einnahmen")
                ' #AxisXLabel and #YValue are chart placeholders filled per data point, here
                ' followed by the trimmed currency sign.
                .ToolTipText = "#AxisXLabel, #YValue" & Allgemeines.Währungszeichen.Trim
                .Color = New SolidColorBrush(Media.Colors.LimeGreen)

                ' Both series bind to the same collection, so each BarChartRecord yields one
                ' revenue point and one expenditure point for its month.
                .DataSource = Values
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Tag", .Path = "Monat"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Name", .Path = "Monatsname"})
                ' Only the YValue path differs between the two series: Einnahmen here, Ausgaben in
                ' the second one.
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "YValue", .Path = "Einnahmen"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "AxisXLabel", .Path = "Monatsname"})
                ' Per-record flags decide whether the value label is shown, separately for revenue
                ' and expenditure.
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelEnabled", .Path = "isLabelEinnahmenEnabled"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelText", .Path = "LabelText"})
            End With

            'AusgabenSerie erzeugen
            With tmpseries2
                .RenderAs = Visifire.Charts.RenderAs.StackedColumn
                .AxisYType = Visifire.Charts.AxisTypes.Primary
                .LegendText = lng.GetValue("Global", "LabelExpenditure", "Ausgaben")
                .ToolTipText = "#AxisXLabel, #YValue" & Allgemeines.Währungszeichen.Trim
                .Color = New SolidColorBrush(Media.Colors.IndianRed)

                .DataSource = Values
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Tag", .Path = "Monat"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Name", .Path = "Monatsname"})
                ' Expenditure height comes from the Ausgaben property of the same records.
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "YValue", .Path = "Ausgaben"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "AxisXLabel", .Path = "Monatsname"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelEnabled", .Path = "isLabelAusgabenEnabled"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "LabelText", .Path = "LabelText"})
            End With

            'Charteigenschaften festlegen
            With tmpchart
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.example"
                .WatermarkText = "by SybeTro"

                'Title
                .Titles.Add(New Visifire.Charts.Title() With {.Text = ImageTitle})

                .ToolTipEnabled = ShowTooltip
                .ToolBarEnabled = ShowToolbar

                ' Export needs a fixed size because ExportChartToFile casts Width and Height to
                ' the bitmap's pixel size; animation is switched off so the single rendered frame
                ' shows the finished columns.
                If ExportAsImage Then
                    .Height = ImageHeight
                    .Width = ImageWidth
                    .AnimationEnabled = False
                    .AnimatedUpdate = False
                Else
                    .AnimationEnabled = True
                    .AnimatedUpdate = True
                End If

                .BorderThickness = New Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = True
                .View3D = False
                .Theme = "Theme1"

                ' One primary Y axis with interlaced grid bands tinted by the given HTML color;
                ' both series use AxisTypes.Primary and so share this axis.
                .AxesY.Add(New Visifire.Charts.Axis() With {.AxisType = Visifire.Charts.AxisTypes.Primary,
                                                            .Title = "",
                                                            .Grids = New Visifire.Charts.ChartGridCollection From {
                                                                New Visifire.Charts.ChartGrid() With {
                                                                .InterlacedColor = New SolidColorBrush(ConvertHTMLColor.FromHTML("#f5f9fa"))}
                                                                }
                                                            })
                ' Revenue is added first, so it comes before expenditure in the chart's series
                ' order.
                .Series.Add(tmpseries)
                    .Series.Add(tmpseries2)
            End With

            If ExportAsImage Then
                With tmpchart
                    ' Measure and arrange the surface
                    ' VERY IMPORTANT
                    .BeginInit()
                    .EndInit()
                    ' The chart is not hosted in a window, so Measure, Arrange and UpdateLayout
                    ' must run at the target size before rendering; without them the bitmap would
                    ' be laid out at no size.
                    .Measure(New Size(ImageWidth, ImageHeight))
                        .Arrange(New Rect(0, 0, ImageWidth, ImageHeight))
                        .UpdateLayout()
                End With


                Try
                    ' New Uri needs an absolute path such as a full file path; a relative or
                    ' invalid string throws here and is reported through the outer Catch.
                    ExportChartToFile(New Uri(ExportPath), tmpchart)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        Catch ex As Exception
            ' The user sees the message and the global handler gets a wrapped exception naming
            ' this class and method.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(CreateNewException("Class [Charts] Function[GetBarChart]", ex))
        End Try

        ' Returned whether or not building or export succeeded.
        Return tmpchart

    End Function

    ''' <summary>
    ''' Erzeugt anhand der gegebenen Werte ein Kuchendiagramm
    ''' </summary>
    ''' <param name="Values">Werte für die Säulen</param>
    ''' <param name="ExportAsImage">Optional als Bild exportieren</param>
    ''' <param name="ExportPath">Optional Pfad wohin der Chart gespeichert werden soll</param>
    ''' <param name="ShowToolbar">Optional Toolbar einblendbar machen</param>
    ''' <param name="ImageTitle">Optionaler Titel</param>
    ''' <param name="YAxisText">Optionaler Y Achesentext</param>
    ''' <param name="XAxisText">Optionaler X Achsentext</param>
    ''' <param name="ImageHeight">Optional die Bildhöhe</param>
    ''' <param name="ImageWidth">Optional die Bilbreite</param>
    ''' <param name="ShowTooltip">Optional Tooltip einblendbar machen</param>
    Public Function GetPieChart(ByVal Values As ObjectModel.ObservableCollection(Of PrivateTypes.[Class].Category), ByVal ShowExpenditures As Boolean,
                Optional ByVal ExportAsImage As Boolean = False, Optional ByVal ExportPath As String = "", Optional ByVal ShowToolbar As Boolean = True,
                Optional ByVal ImageTitle As String = "", Optional ByVal YAxisText As String = "", Optional ByVal XAxisText As String = "",
                Optional ByVal ImageHeight As Double = 360, Optional ByVal ImageWidth As Double = 980, Optional ByVal ShowTooltip As Boolean = True) As Visifire.Charts.Chart
        Dim tmpchart As New Visifire.Charts.Chart
        Dim pieseries As Visifire.Charts.DataSeries

        Try
            Dim kuchenDaten As New Visifire.Charts.DataSeries
            kuchenDaten.RenderAs = Visifire.Charts.RenderAs.Pie
            pieseries = kuchenDaten
            With pieseries
                .DataSource = Values
                ' ShowExpenditures picks the slice size: False maps YValue to TotalEinnahmen, True
                ' to TotalAusgaben; each Category becomes one slice named by its Name.
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "YValue", .Path = If(ShowExpenditures = False, "TotalEinnahmen", "TotalAusgaben")})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "AxisXLabel", .Path = "Name"})
                .DataMappings.Add(New Visifire.Charts.DataMapping() With {.MemberName = "Tag", .Path = "Name"})

                .RenderAs = Visifire.Charts.RenderAs.Pie
                ' Each slice label shows its category name and value through the chart
                ' placeholders.
                .LabelText = "#AxisXLabel, #YValue"
            End With

            'Charteigenschaften festlegen
            With tmpchart
                .Watermark = True
                .WatermarkHref = "http://www.sybetro.example"
                .WatermarkText = "by SybeTro"
                'Title
                .Titles.Add(New Visifire.Charts.Title() With {.Text = ImageTitle})

                .ToolTipEnabled = ShowTooltip
                .ToolBarEnabled = ShowToolbar

                If ExportAsImage Then
                    .Height = ImageHeight
                    .Width = ImageWidth
                    .AnimationEnabled = False
                    .AnimatedUpdate = False
                Else
                    .AnimationEnabled = True
                    .AnimatedUpdate = True
                End If

                .BorderThickness = New Thickness(0)
                .SmartLabelEnabled = True
                .ShadowEnabled = True
                ' Unlike the bar chart, the pie is drawn in 3D with a different theme.
                .View3D = True
                .Theme = "Theme2"
                .Series.Add(pieseries)

            End With

            ' Same export sequence as in GetBarChart: force layout at the requested size, then
            ' write the PNG.
            If ExportAsImage Then
                With tmpchart
                    ' Measure and arrange the surface
                    ' VERY IMPORTANT
                    .BeginInit()
                    .EndInit()
                    .Measure(New Size(ImageWidth, ImageHeight))
                    .Arrange(New Rect(0, 0, ImageWidth, ImageHeight))
                    .UpdateLayout()
                End With

                Try
                    ExportChartToFile(New Uri(ExportPath), tmpchart)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        Catch ex As Exception
            ' Reported the same way as in GetBarChart, and the chart is still returned below.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(CreateNewException("Class [Charts] Function[GetPieChart]", ex))
        End Try

        Return tmpchart

    End Function

    ''' <summary>
    ''' Exportiert den übergebenden Chart als Bild nach PNG
    ''' </summary>
    Private Shared Function ExportChartToFile(ByVal Path As Uri, ByVal Chart As Visifire.Charts.Chart) As Boolean
        'Chart als Bild exportieren
        If Path IsNot Nothing Then
            ' Keeps the current layout transform so the Finally block can restore it after
            ' rendering.
            Dim transform As Media.Transform = Chart.LayoutTransform

            Try
                transform = Chart.LayoutTransform

                ' Cleared while rendering so the bitmap shows the untransformed chart at its own
                ' Width and Height.
                Chart.LayoutTransform = Nothing

                ' At 96 DPI one device-independent unit maps to one pixel, so the default 980 by
                ' 360 gives a 980 by 360 pixel PNG in premultiplied BGRA.
                Dim bmp As New Media.Imaging.RenderTargetBitmap(CInt(Chart.Width), CInt(Chart.Height), 96, 96, Media.PixelFormats.Pbgra32)
                bmp.Render(Chart)


                ' FileMode.Create replaces any existing file at the path.
                Using fs As New System.IO.FileStream(Path.LocalPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    Dim encoder As New Media.Imaging.PngBitmapEncoder
                    encoder.Frames.Add(Media.Imaging.BitmapFrame.Create(bmp))
                    encoder.Save(fs)
                End Using
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs on success and on failure, so the chart on screen keeps its transform
                ' either way.
                Chart.LayoutTransform = transform
            End Try

            ' True only after the PNG has been written; a failure throws instead of returning
            ' False.
            Return True
        End If

        ' Reached only when no Uri was given; the builders always pass one, so for them this
        ' return does not occur.
        Return False
    End Function

    ''' <summary>
    ''' Gibt die als PathUrl übergebene PNG Datei als Image zurück.
    ''' Optional kann die Datei danach gelöscht werden.
    ''' </summary>
    Public Shared Function ExportChartAsBitmapSource(ByVal PicturePath As String, ByVal DeleteTmpFile As Boolean) As Media.Imaging.BitmapSource
        'Chart als PNG Datei auslesen und zurückgeben
        Try
            ' FileShare.Read lets other readers open the file while it is decoded.
            Using fs As New System.IO.FileStream(PicturePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' BitmapCacheOption.OnLoad reads all pixels before the stream closes, so the
                ' returned frame stays usable after the Using block ends and after the file is
                ' deleted below.
                Dim gpd As New Media.Imaging.PngBitmapDecoder(fs, Media.Imaging.BitmapCreateOptions.PreservePixelFormat, Media.Imaging.BitmapCacheOption.OnLoad)
                Dim bs As Media.Imaging.BitmapSource
                ' Only the first frame of the PNG is returned.
                bs = gpd.Frames(0)

                Return bs
            End Using
        Catch ex As Exception
            ' A missing or unreadable file yields Nothing instead of an exception, so callers must
            ' check the result.
            Return Nothing
        Finally
            'Bild löschen wenn gewünscht
            If DeleteTmpFile = True Then
                ' Runs after the read whether it succeeded or not; a failed delete is ignored.
                Try
                    Kill(PicturePath)
                Catch ex As Exception

                End Try
            End If

        End Try
    End Function
#End Region 'Public Functions
End Class

End Namespace
