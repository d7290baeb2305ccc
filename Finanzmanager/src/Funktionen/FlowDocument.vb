Imports System.Data
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Contracts.Repository
Imports Finanzmanager.Data.Repositories
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.PrivateTypes.Class.Structures
Imports Finanzmanager.Special.Comparer
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.Funktionen
''' <summary>
''' Hosts the flow-content styles in its own resources so the Get… builders can look them up by key
''' and assemble Paragraph and Table blocks for a FlowDocument. Services come from the Unity
''' container, and font settings are written into the style setters before any content is built.
''' </summary>
Public Class FlowDocument
    Inherits Window

    ''' <summary>
    ''' Unity container passed in by the caller. Every property below resolves its service from it
    ''' on each access; nothing is cached in this class.
    ''' </summary>
    Dim IUContainer As IUnityContainer

    ''' <summary>
    ''' Order matters here: the dictionary must be merged before any style property is assigned,
    ''' because each setter calls SetStyles, which looks the style up with FindResource.
    ''' </summary>
    Sub New(ByVal Container As IUnityContainer)

        IUContainer = Container

        'Diesen Dictonary-Eintrag brauchen wir, damit das Designer die FlowContent-Styles kennt.
        DictonarySetzen()

        ' DefaultFont builds a fresh object on each read, so every block starts from Segoe UI, 11,
        ' black, normal. A change made for one style, such as DemiBold for the column header, does
        ' not carry into the next.
        Dim Schrift As SchriftSettings = DefaultFont
        'Bei TabellenInhaltTextStyle wird der Text ganz normal gesetzt.
        TabellenInhaltTextStyle = Schrift
        'TabellenSpaltenKopfTextStyle fett markieren
        Schrift = DefaultFont
        Schrift.SchriftGewicht = FontWeights.DemiBold
        TabellenSpaltenKopfTextStyle = Schrift
        'Seitenüberschrifts-Font ist größer
        Schrift = DefaultFont
        Schrift.SchriftGewicht = FontWeights.Bold
        Schrift.Schriftgröße = 18
        Seitenüberschrift = Schrift
        'Einnahmezeile in der Einnahmenfarbe färben
        Schrift = DefaultFont
        ' The income and expense colours are read from the repository settings, so the repository
        ' must be registered in the container before this window is created.
        Schrift.Schriftfarbe = Repository.Settings.EinnahmenFarbe
        TabellenEinnahmenZeile = Schrift
        'Ausgabezeile in der Ausgabenfarbe färben
        Schrift = DefaultFont
        Schrift.Schriftfarbe = Repository.Settings.AusgabenFarbe
        TabellenAusgabenZeile = Schrift
    End Sub

    ''' <summary>
    ''' Clearing before adding keeps exactly one merged dictionary, so repeated calls from
    ''' OverrideStyles do not stack copies of the same style file.
    ''' </summary>
    Private Sub DictonarySetzen()

        'Ressouce-Dictonary erstellen - Diesen Dictonary-Eintrag brauchen wir, damit das Designer die FlowContent-Styles kennt.
        Dim RD As ResourceDictionary = New ResourceDictionary
        RD.Source = New Uri("/Finanzmanager;component/Resources/Dictionaries/FlowDocumentStil.xaml", UriKind.RelativeOrAbsolute)
        Resources.MergedDictionaries.Clear()
        Resources.MergedDictionaries.Add(RD)
    End Sub

    ''' <summary>
    ''' Resolved anew from the container on every use; supplies the localized column captions in
    ''' GetEinAusgabenÜbersicht.
    ''' </summary>
    Private ReadOnly Property lng As ILngRepository
        Get
            Return IUContainer.Resolve(Of ILngRepository)()
        End Get
    End Property

    Private ReadOnly Property ProgrammInfos As ProgrammInfos
        Get
            Return IUContainer.Resolve(Of Repository).ProgrammInfos
        End Get
    End Property


    ''' <summary>
    ''' Resolved from the container on every read rather than stored, so each access returns
    ''' whatever instance the container hands out.
    ''' </summary>
    Public ReadOnly Property Repository As Repository
        Get
            Return IUContainer.Resolve(Of Repository)()
        End Get
    End Property
#Region "Styles"
    ''' <summary>
    ''' Each write-only style property forwards to SetStyles, using its own name as the resource
    ''' key. The XAML dictionary must therefore contain a style with exactly that key.
    ''' </summary>
    Public WriteOnly Property TabellenEinnahmenZeile() As SchriftSettings
        Set(ByVal value As SchriftSettings)
            SetStyles("TabellenEinnahmenZeile", value)
        End Set
    End Property
    Public WriteOnly Property TabellenAusgabenZeile() As SchriftSettings
        Set(ByVal value As SchriftSettings)
            SetStyles("TabellenAusgabenZeile", value)
        End Set
    End Property
    Public WriteOnly Property Seitenüberschrift() As SchriftSettings
        Set(ByVal value As SchriftSettings)
            SetStyles("Seitenüberschrift", value)
        End Set
    End Property
    Public WriteOnly Property TabellenSpaltenKopfTextStyle() As SchriftSettings
        Set(ByVal value As SchriftSettings)
            SetStyles("TabellenSpaltenKopfTextStyle", value)
        End Set
    End Property
    Public WriteOnly Property TabellenInhaltTextStyle() As SchriftSettings
        Set(ByVal value As SchriftSettings)
            SetStyles("TabellenInhaltTextStyle", value)
        End Set
    End Property


    ''' <summary>
    ''' Returns a new instance on each call, so callers can change the result freely without
    ''' touching other styles.
    ''' </summary>
    Public ReadOnly Property DefaultFont As SchriftSettings
        Get
            Dim Schrift As New SchriftSettings
            With Schrift
                .Schriftart = "Segoe UI"
                .Schriftfarbe = Colors.Black
                .Schriftgröße = 11
                .SchriftGewicht = FontWeights.Normal
                .SchriftStil = FontStyles.Normal
            End With
            Return Schrift
        End Get

    End Property
    ''' <summary>
    ''' Walks the setters of the named style and overwrites only those for FontSize, FontWeight,
    ''' Foreground, FontStyle and FontFamily. Setters for any other property keep their XAML values.
    ''' A style that lacks one of these setters simply keeps that aspect unchanged.
    ''' </summary>
    Private Sub SetStyles(ByVal Stylename As String, ByVal Sytles As SchriftSettings)
        Try
            ' FindResource throws if the key is missing; that exception, like any other in the
            ' loop, ends in the message box below instead of reaching the caller.
            Dim Style As Style = Me.FindResource(Stylename)
            For i As Int16 = 0 To Style.Setters.Count - 1
                Dim SetterItem As Setter = CType(Style.Setters(i), Setter)
                Select Case SetterItem.Property.Name
                    Case "FontSize"
                        SetterItem.Value = Sytles.Schriftgröße
                    Case "FontWeight"
                        SetterItem.Value = Sytles.SchriftGewicht
                    Case "Foreground"
                        ' The setting holds a Color, but Foreground needs a Brush, so a solid
                        ' brush is wrapped around it.
                        SetterItem.Value = New SolidColorBrush(Sytles.Schriftfarbe)
                    Case "FontStyle"
                        SetterItem.Value = Sytles.SchriftStil
                    Case "FontFamily"
                        Dim SchriftArt As New System.Windows.Media.FontFamily(Sytles.Schriftart)
                        SetterItem.Value = SchriftArt
                End Select
            Next

        Catch ex As Exception
            MsgBox("SetStyles: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the dictionary first so every style starts again from its XAML values, then applies
    ''' the five given settings. The result therefore does not depend on earlier calls.
    ''' </summary>
    Public Sub OverrideStyles(ByVal EinnahmenSchriftStil As SchriftSettings, ByVal AusgabenSchriftStil As SchriftSettings, _
                              ByVal TabellenSpaltenKopfTextStil As SchriftSettings, ByVal TabellenInhaltTextStil As SchriftSettings, _
                              ByVal SeitenüberschriftStil As SchriftSettings)

        DictonarySetzen()
        TabellenEinnahmenZeile = EinnahmenSchriftStil
        TabellenAusgabenZeile = AusgabenSchriftStil
        TabellenSpaltenKopfTextStyle = TabellenSpaltenKopfTextStil
        Seitenüberschrift = SeitenüberschriftStil
        TabellenInhaltTextStyle = TabellenInhaltTextStil
    End Sub
#End Region

    ''' <summary>
    ''' Uses the "Tabellenüberschrift" resource directly as the run's style. If the key is absent,
    ''' TryFindResource returns Nothing and the text stays unstyled.
    ''' </summary>
    Public Function GetTabellenÜbschrift(ByVal Überschrift As String) As Paragraph
        Dim Section As New Paragraph
        Dim TextItem As New Run
        TextItem.Style = Me.TryFindResource("Tabellenüberschrift")
        TextItem.Text = Überschrift
        Section.Inlines.Add(TextItem)
        Section.TextAlignment = TextAlignment.Center
        Section.TextDecorations = TextDecorations.Underline
        Return Section
    End Function
    ''' <summary>
    ''' Builds an income and expense table from the records. Column widths and header captions
    ''' follow the order of ShowColumnList, and when no list is given all six columns are shown.
    ''' </summary>
    Public Function GetEinAusgabenÜbersicht(ByVal Values As List(Of Record), _
                                            Optional ByVal ShowColumnList As List(Of String) = Nothing) As Table
        Dim NewTable As New Table
        NewTable.Style = New Style(GetType(Table), Me.TryFindResource("Tabelle"))
        NewTable.RowGroups.Add(New TableRowGroup)
        Dim NewTableRow As TableRow
        Dim NewTableCell As TableCell
        Dim TableOrderList As New List(Of String) From {"Datum", "Art", "Betrag", "Kategorie", "Verwendungszweck", "Notiz"}
        ' TableOrderList fixes the column order of the converted DataTable. If conversion yields
        ' Nothing, an empty styled table with no rows is returned.
        Dim Entries As DataTable = Converter.RecordToDataTable(Values, TableOrderList)
        If IsNothing(Entries) Then Return NewTable

        If IsNothing(ShowColumnList) Then
            ShowColumnList = New List(Of String) From {"Datum", "Art", "Betrag", "Kategorie", "Verwendungszweck", "Notiz"}
        End If

        For Each Item In ShowColumnList
            If Not ShowColumnList.Contains(Item, New StringListIgnoreCase) Then Continue For
            Select Case Item
                Case "Datum"
                    ' Widths are star-relative. With Datum, Betrag and Notiz shown, the stars are
                    ' 0.5, 0.4 and 1, which total 1.9, so Datum takes about 26% of the width.
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "Art"
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "Betrag"
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(0.4, GridUnitType.Star)})
                Case "Kategorie"
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
                Case "Verwendungszweck"
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
                Case "Notiz"
                    NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
            End Select
        Next

        NewTable.RowGroups(0).Rows.Add(New TableRow())
        NewTableRow = NewTable.RowGroups(0).Rows(0)

        'Spaltenkopf setzen

        For Each Item In ShowColumnList
            If Not ShowColumnList.Contains(Item, New StringListIgnoreCase) Then Continue For
            Dim Column As New Run
            ' The header run is based on TabellenSpaltenKopfTextStyle, the style that the
            ' constructor or OverrideStyles made DemiBold.
            Column.Style = New Style(GetType(Run), Me.TryFindResource("TabellenSpaltenKopfTextStyle"))
            Select Case Item
                Case "Datum"
                    ' Captions come from the "Global" section of the language repository, with the
                    ' German column name passed as the third argument.
                    Column.Text = lng.GetValue("Global", "ColumnDate", "Datum")
                Case "Art"
                    Column.Text = lng.GetValue("Global", "ColumnKind", "Art")
                Case "Betrag"
                    Column.Text = lng.GetValue("Global", "ColumnAmount", "Betrag")
                Case "Kategorie"
                    Column.Text = lng.GetValue("Global", "ColumnCategory", "Kategorie")
                Case "Verwendungszweck"
                    Column.Text = lng.GetValue("Global", "ColumnPurpose", "Verwendungszweck")
                Case "Notiz"
                    Column.Text = lng.GetValue("Global", "ColumnNotice", "Notiz")
            End Select

            NewTableCell = New TableCell(New Paragraph(Column))
            NewTableCell.Style = New Style(GetType(TableCell), Me.TryFindResource("TabellenSpaltenKopf"))
            NewTableRow.Cells.Add(NewTableCell)
        Next

        ' Data cells are produced in the column order of Entries, which TableOrderList set, and
        ' then filtered by ShowColumnList using the StringListIgnoreCase comparer.
        For Each Row As DataRow In Entries.Rows
            'Neue Zeile hinzufügen
            NewTable.RowGroups(0).Rows.Add(New TableRow())
            NewTableRow = NewTable.RowGroups(0).Rows(NewTable.RowGroups(0).Rows.Count - 1)

            For Each Column As DataColumn In Entries.Columns
                Dim ValueItem As String = Row(Column).ToString
                Select Case Column.ColumnName
                    'Datumsformat formatieren
                    Case "Datum"
                        ' CDate and ToShortDateString both follow the current culture, so the same
                        ' date may print as 31.12.2020 or 12/31/2020.
                        ValueItem = CDate(ValueItem).ToShortDateString
                    Case "Betrag"
                        ' FormatCurrency uses the regional currency format; under a German
                        ' culture, 12.5 becomes "12,50 €".
                        ValueItem = FormatCurrency(ValueItem)
                    Case "Art"
                        ' Only the exact value "Ausgabe" selects the expense row style; every
                        ' other value, including an empty one, gets the income style.
                        If ValueItem = "Ausgabe" Then
                            NewTableRow.Style = New Style(GetType(TableRow), Me.TryFindResource("TabellenAusgabenZeile"))
                        Else
                            NewTableRow.Style = New Style(GetType(TableRow), Me.TryFindResource("TabellenEinnahmenZeile"))
                        End If
                End Select
                Dim ValueLine As New Run(ValueItem)
                NewTableCell = New TableCell(New Paragraph(ValueLine))
                NewTableCell.Style = New Style(GetType(TableCell), Me.TryFindResource("TabellenZelleInhalt"))

                ' The row style above is already set before this filter, so rows keep their income
                ' or expense colouring even when the Art column is hidden.
                If Not ShowColumnList.Contains(Column.ColumnName, New StringListIgnoreCase) Then Continue For

                NewTableRow.Cells.Add(NewTableCell)
            Next
        Next
        Return NewTable
    End Function

    ''' <summary>
    ''' Adding a UIElement to Inlines wraps it in an InlineUIContainer, so the image sits centred
    ''' inside the paragraph.
    ''' </summary>
    Public Function GetImage(ByVal Picture As System.Windows.Controls.Image) As Paragraph
        Dim p As New System.Windows.Documents.Paragraph
        p.TextAlignment = TextAlignment.Center
        p.Inlines.Add(Picture)
        Return p
    End Function
    ''' <summary>
    ''' Generic table: one equal-width star column per DataTable column, a header row from the
    ''' column names, and every value printed via ToString with no date or currency formatting.
    ''' </summary>
    Public Function GetTabelle(ByVal Daten As DataTable) As Table
        Dim NewTable As New Table
        NewTable.Style = New Style(GetType(Table), Me.TryFindResource("Tabelle"))
        NewTable.RowGroups.Add(New TableRowGroup)
        Dim NewTableRow As TableRow
        Dim NewTableCell As TableCell
        'Ggf. nötige Spaltenen erzeugen
        For ic = 0 To Daten.Columns.Count - 1
            NewTable.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
        Next

        ' The header is always row 0. An input with no rows still yields a table holding just that
        ' header row.
        NewTable.RowGroups(0).Rows.Add(New TableRow())
        NewTableRow = NewTable.RowGroups(0).Rows(0)

        'Spaltenkopf setzen
        For ic = 0 To Daten.Columns.Count - 1
            Dim Column As New Run
            Column.Style = New Style(GetType(Run), Me.TryFindResource("TabellenSpaltenKopfTextStyle"))
            Column.Text = Daten.Columns(ic).ColumnName
            NewTableCell = New TableCell(New Paragraph(Column))
            NewTableCell.Style = New Style(GetType(TableCell), Me.TryFindResource("TabellenSpaltenKopf"))
            NewTableRow.Cells.Add(NewTableCell)
        Next

        For Each Row As DataRow In Daten.Rows
            'Neue Zeile hinzufügen
            NewTable.RowGroups(0).Rows.Add(New TableRow())
            NewTableRow = NewTable.RowGroups(0).Rows(NewTable.RowGroups(0).Rows.Count - 1)

            For Each Column As DataColumn In Daten.Columns
                Dim ValueItem As String = Row(Column.ColumnName).ToString

                'Normaler Zeilen-Style wird definiert
                NewTableRow.Style = New Style(GetType(TableRow), Me.TryFindResource("TabellenNormalTextZeile"))

                Dim ValueLine As New Run(ValueItem)
                NewTableCell = New TableCell(New Paragraph(ValueLine))
                NewTableCell.Style = New Style(GetType(TableCell), Me.TryFindResource("TabellenZelleInhalt"))

                NewTableRow.Cells.Add(NewTableCell)
            Next
        Next
        Return NewTable
    End Function

    ''' <summary>
    ''' Wraps the text in a run based on the "Seitenüberschrift" style, which the constructor makes
    ''' bold at size 18 unless OverrideStyles replaces it.
    ''' </summary>
    Public Function GetSeitenÜberschrift(ByVal Text As String) As Paragraph
        Dim Section As New Paragraph
        Section.TextAlignment = TextAlignment.Center
        Dim TextItem As New Run
        TextItem.Style = New Style(GetType(Run), Me.TryFindResource("Seitenüberschrift"))
        TextItem.Text = Text
        Section.Inlines.Add(TextItem)
        Return Section
    End Function

End Class
End Namespace
