' Builds WPF flow-document blocks (headings, centred image paragraphs, and tables of bookings or
' of a DataTable) and styles them from a resource dictionary loaded into this window's resources.
' The constructor loads the dictionary and then overwrites the font setters of five named styles,
' taking the row colours from ProgramSetting. OverrideStyles reloads the dictionary and applies
' one font to all five styles. The Get… functions create elements whose styles are looked up by
' key in this window, so the window serves as the resource scope for FindResource and
' TryFindResource.
Imports System.Windows
Imports System.Windows.Documents
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Repositories
Imports Microsoft.Practices.Unity
Imports System.Windows.Media

Namespace Finanzmanager.Controller
Public Class FlowDocument
    Inherits System.Windows.Window

    Dim IUContainer As IUnityContainer

    Public Sub New(Container As IUnityContainer)
        IUContainer = Container

        ' Must run before the style assignments below, because SetStyles looks the style keys up
        ' in Me.Resources and reports a missing key only by message box.
        DictonarySetzen()

        'Reset Defaults
        Dim Styles As FlowDocumentFont = DefaultFont
        TabellenInhaltTextStyle = Styles
        ' Each style starts again from a fresh DefaultFont. Without this, the DemiBold header
        ' weight would carry into the page heading, and the heading's Bold at size 18 would carry
        ' into the row styles.
        Styles = DefaultFont
        Styles.Weight = FontWeights.DemiBold
        TabellenSpaltenKopfTextStyle = Styles
        Styles = DefaultFont
        Styles.Weight = FontWeights.Bold
        Styles.Size = 18
        Seitenüberschrift = Styles

        Styles = DefaultFont
        ' The two row styles differ only in Foreground: revenue rows get RevenueColor and
        ' expenditure rows get ExpenditureColor, both in Segoe UI 11 at normal weight.
        Styles.Color = IUContainer.Resolve(Of Repositories.ProgramSetting)().RevenueColor
        TabellenEinnahmenZeile = Styles
        Styles = DefaultFont
        Styles.Color = IUContainer.Resolve(Of Repositories.ProgramSetting)().ExpenditureColor
        TabellenAusgabenZeile = Styles
    End Sub

    ''' <summary>
    ''' Loads the style dictionary anew and makes it the only merged dictionary, so repeated calls
    ''' replace it rather than stacking copies, and every style starts from its XAML values.
    ''' </summary>
    Private Sub DictonarySetzen()
        Dim Dictionary As New ResourceDictionary

        Dictionary.Source = New Uri("/Finanzmanager;component/Resources/Dictionaries/FlowDocumentStil.xaml", UriKind.RelativeOrAbsolute)
        Me.Resources.MergedDictionaries.Clear()
        Me.Resources.MergedDictionaries.Add(Dictionary)
    End Sub

    ''' <summary>
    ''' Each of these properties resolves from the container on every access; whether the same
    ''' instance comes back depends on how the type is registered.
    ''' </summary>
    Private ReadOnly Property lng As Contracts.Repository.ILngRepository
        Get
            Return IUContainer.Resolve(Of Contracts.Repository.ILngRepository)
        End Get
    End Property

    Private ReadOnly Property ProgramInfo As ProgramInfo
        Get
            Return IUContainer.Resolve(Of ProgramInfo)
        End Get
    End Property

    Public ReadOnly Property ProgramSetting As ProgramSetting
        Get
            Return IUContainer.Resolve(Of ProgramSetting)
        End Get
    End Property

#Region "Formatierung"
    ''' <summary>
    ''' Setting any of these five properties rewrites the setters of the style with the same key.
    ''' There is no getter, so current values can only be read from the resources.
    ''' </summary>
    Public WriteOnly Property TabellenEinnahmenZeile As FlowDocumentFont
        Set(value As FlowDocumentFont)
            SetStyles("TabellenEinnahmenZeile", value)
        End Set
    End Property

    Public WriteOnly Property TabellenAusgabenZeile As FlowDocumentFont
        Set(value As FlowDocumentFont)
            SetStyles("TabellenAusgabenZeile", value)
        End Set
    End Property

    Public WriteOnly Property Seitenüberschrift As FlowDocumentFont
        Set(value As FlowDocumentFont)
            SetStyles("Seitenüberschrift", value)
        End Set
    End Property

    Public WriteOnly Property TabellenSpaltenKopfTextStyle As FlowDocumentFont
        Set(value As FlowDocumentFont)
            SetStyles("TabellenSpaltenKopfTextStyle", value)
        End Set
    End Property

    Public WriteOnly Property TabellenInhaltTextStyle As FlowDocumentFont
        Set(value As FlowDocumentFont)
            SetStyles("TabellenInhaltTextStyle", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns a new object on every read, so a caller can change it without affecting styles
    ''' already set: Segoe UI, black, size 11, normal weight and style.
    ''' </summary>
    Public ReadOnly Property DefaultFont As FlowDocumentFont
        Get
            Dim Style As New FlowDocumentFont
            Style.Family = New FontFamily("Segoe UI")
            Style.Color = Colors.Black
            Style.Size = 11
            Style.Weight = FontWeights.Normal
            Style.Style = FontStyles.Normal

            Return Style
        End Get
    End Property

    ''' <summary>
    ''' Finds the style by key and overwrites the value of each setter that targets FontSize,
    ''' FontWeight, Foreground, FontStyle or FontFamily. Setters for other properties keep their
    ''' XAML values, and a style lacking one of these setters does not gain it.
    ''' </summary>
    Private Sub SetStyles(Stylename As String, Sytles As FlowDocumentFont)
        ' A missing key, or a style that WPF has already sealed by using it, raises an exception
        ' here that is only shown in a message box.
        Try
            Dim TableVPStyle As Style = CType(Me.FindResource(Stylename), Style)
            Dim Setter As Setter
            For i As Short = 0 To TableVPStyle.Setters.Count - 1
                Setter = TableVPStyle.Setters(i)

                Select Case Setter.Property.Name
                    Case "FontSize"
                        Setter.Value = Sytles.Size
                    Case "FontWeight"
                        Setter.Value = Sytles.Weight
                    Case "Foreground"
                        ' Foreground takes a Brush, so the colour is wrapped in a new
                        ' SolidColorBrush.
                        Setter.Value = New SolidColorBrush(Sytles.Color)
                    Case "FontStyle"
                        Setter.Value = Sytles.Style
                    Case "FontFamily"
                        Setter.Value = Sytles.Family
                End Select
            Next
        Catch ex As Exception
            MsgBox("SetStyles: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the dictionary first so that the styles being rewritten are fresh objects. It then
    ''' gives all five styles the same font, which also replaces the revenue and expenditure colours
    ''' and the heading's bold size 18 set by the constructor.
    ''' </summary>
    Public Sub OverrideStyles(FontSettings As FlowDocumentFont)
        DictonarySetzen()

        TabellenEinnahmenZeile = FontSettings
        TabellenAusgabenZeile = FontSettings
        TabellenSpaltenKopfTextStyle = FontSettings
        Seitenüberschrift = FontSettings
        TabellenInhaltTextStyle = FontSettings
    End Sub
#End Region

    ''' <summary>
    ''' Uses the "Tabellenüberschrift" resource style directly rather than a style based on it. That
    ''' key is not one of the five SetStyles rewrites, so it keeps its XAML formatting, and a
    ''' missing key leaves the run unstyled.
    ''' </summary>
    Public Function GetTabellenÜbschrift(Überschrift As String) As Paragraph
        Dim Paragraph As New Paragraph
        Dim Run As Run
        Run = New Run
        Run.Style = CType(Me.TryFindResource("Tabellenüberschrift"), Style)

        Run.Text = Überschrift

        Paragraph.Inlines.Add(Run)
        Paragraph.TextAlignment = TextAlignment.Center
        Paragraph.TextDecorations = TextDecorations.Underline

        Return Paragraph
    End Function

    ''' <summary>
    ''' Builds a booking table with a header row from ShowColumnList, one row per booking, and an
    ''' optional total row. Values of Nothing yields the styled table with no columns or rows.
    ''' </summary>
    Public Function GetEinAusgabenÜbersicht(Values As List(Of Model.Booking), Optional ShowColumnList As List(Of String) = Nothing, Optional TotalMonthValue As String = Nothing) As Table
        Dim Table As New Table

        '//Formatierung der Tabelle laden
        Table.Style = New Style(GetType(Table), CType(Me.TryFindResource("Tabelle"), Style))
        'Beim erstellen der Tabelle zwingend angeben: wird später benötigt
        Table.RowGroups.Add(New TableRowGroup)

        '------------------------------------------
        '//Übersetzungstabelle erstellen
        Dim BookingProperties As New Dictionary(Of String, String)
        ' Maps Booking property names to the column keys used in ShowColumnList and as translation
        ' keys. Data cells are added in the order of these keys, so headers and cells line up only
        ' when ShowColumnList lists its columns in the same relative order.
        BookingProperties.Add("Date", "ColumnDate")
        BookingProperties.Add("UniqueID", "ColumnUniqueID")
        BookingProperties.Add("BankAccountName", "ColumnAccount")
        BookingProperties.Add("KindTranslated", "ColumnKind")
        BookingProperties.Add("Amount", "ColumnAmount")
        BookingProperties.Add("FullCategoryName", "ColumnCategory")
        BookingProperties.Add("Purpose", "ColumnPurpose")
        BookingProperties.Add("Notice", "ColumnNotice")
        '------------------------------------------
        '//Ist Values leer, nichts tun
        If IsNothing(Values) Then Return Table
        '//Ist ShowColumnList leer? Dann gellten alle 
        If IsNothing(ShowColumnList) Then
            ShowColumnList = New List(Of String)
            ShowColumnList.Add("ColumnDate")
            ShowColumnList.Add("ColumnUniqueID")
            ShowColumnList.Add("ColumnAccount")
            ShowColumnList.Add("ColumnKind")
            ShowColumnList.Add("ColumnAmount")
            ShowColumnList.Add("ColumnCategory")
            ShowColumnList.Add("ColumnPurpose")
            ShowColumnList.Add("ColumnNotice")
        End If
        '------------------------------------------
        '//Spaltenkopf
        Table.RowGroups(0).Rows.Add(New TableRow)
        Dim TableRow As TableRow = Table.RowGroups(0).Rows(0)
        '//Spalten erstellen
        For Each ColumnName As String In ShowColumnList
            Dim TableInline As Run
            Dim TableCell As TableCell

            ' Only the eight known keys get a TableColumn; an unknown key still gets a header
            ' cell. Star widths are shares of the total: with all eight columns the sum is
            ' 4×0.5+0.4+3×1 = 5.4, so Amount gets 0.4/5.4 ≈ 7% and Category 1/5.4 ≈ 19% of the
            ' width.
            Select Case ColumnName
                Case "ColumnDate"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "ColumnUniqueID"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "ColumnAccount"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "ColumnKind"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
                Case "ColumnAmount"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(0.4, GridUnitType.Star)})
                Case "ColumnCategory"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
                Case "ColumnPurpose"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
                Case "ColumnNotice"
                    Table.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
            End Select

            ' The header text is the translation of the column key in section "Global", with
            ' "[Nothing found!]" when no translation is found.
            TableInline = New Run With {.Style = New Style(GetType(Run), CType(Me.TryFindResource("TabellenSpaltenKopfTextStyle"), Style)), .Text = lng.GetValue("Global", ColumnName, "[Nothing found!]")}
            TableCell = New TableCell With {.Style = New Style(GetType(TableCell), CType(Me.TryFindResource("TabellenSpaltenKopf"), Style))}
            TableCell.Blocks.Add(New Paragraph(TableInline))
            TableRow.Cells.Add(TableCell)
        Next

        For Each V As Model.Booking In Values
            '//Hinzufügen
            Table.RowGroups(0).Rows.Add(New TableRow)
            ' The new row is the last one. It then gets the expenditure style when Kind is exactly
            ' "Ausgabe", and the revenue style for any other Kind.
            TableRow = Table.RowGroups(0).Rows(Table.RowGroups(0).Rows.Count - 1)
            '//ist es eine Ausgabe?
            If V.Kind = "Ausgabe" Then TableRow.Style = New Style(GetType(TableRow), CType(Me.TryFindResource("TabellenAusgabenZeile"), Style)) Else TableRow.Style = New Style(GetType(TableRow), CType(Me.TryFindResource("TabellenEinnahmenZeile"), Style))

            For Each BookingProperty As String In BookingProperties.Keys
                Dim PropertyInfo As Reflection.PropertyInfo   '//Die Eigenschaft aus dem Objekt Booking holen
                ' A key with no matching public property on Booking is skipped without creating a
                ' cell.
                PropertyInfo = GetType(Model.Booking).GetProperty(BookingProperty)
                If IsNothing(PropertyInfo) Then Continue For

                '//Den Wert holen
                Dim PropertyValue As String = CStr(PropertyInfo.GetValue(V, Nothing))
                '//Wert Formatieren
                Select Case BookingProperty
                    ' Dates are rendered in the current culture's short date format, and CDate
                    ' throws if the text does not parse. Formatting runs before the visibility
                    ' check, so hidden columns are formatted too.
                    Case "Date"
                        PropertyValue = CDate(PropertyValue).ToShortDateString
                    Case "Amount"
                        PropertyValue = Utilities.Common.FormatCurrency(PropertyValue)
                End Select
                '//Neues Untersten Knoten erstellen
                Dim TableInline As New Run(PropertyValue)
                Dim TableCell As New TableCell(New Paragraph(TableInline))
                TableCell.Style = New Style(GetType(TableCell), CType(Me.TryFindResource("TabellenZelleInhalt"), Style))
                '//Dürfte diese Spalte angezeigt werden?
                If Not (ShowColumnList.Contains(BookingProperties(BookingProperty), New Classes.Functions.Comparer.IEStringIgnoreCase)) Then Continue For
                '//In den Übergeordneten Knoten hinzufügen
                TableRow.Cells.Add(TableCell)
            Next
        Next

        '------------------------------------------
        If IsNothing(TotalMonthValue) = False Then
            ' The total row reuses the expenditure row style and holds one cell spanning every
            ' created column; with the default columns ColumnSpan is 8.
            Dim LastTableRow As New TableRow
            LastTableRow.Style = New Style(GetType(TableRow), CType(Me.TryFindResource("TabellenAusgabenZeile"), Style))

            Dim TableCell As New TableCell(New Paragraph(New Run(TotalMonthValue)))

            ' FindResource, unlike the TryFindResource calls elsewhere, throws if
            ' "TabelleGesamtWert" is missing.
            TableCell.Style = New Style(GetType(TableCell), CType(Me.FindResource("TabelleGesamtWert"), Style))
            TableCell.ColumnSpan = Table.Columns.Count

            LastTableRow.Cells.Add(TableCell)
            Table.RowGroups(0).Rows.Add(LastTableRow)
        End If

        Return Table
    End Function

    ''' <summary>
    ''' The Image becomes an inline UI element of the paragraph. A WPF element can have only one
    ''' parent, so the same Image instance cannot sit in two paragraphs at once.
    ''' </summary>
    Public Function GetImage(Picture As System.Windows.Controls.Image) As Paragraph
        Dim P = New Paragraph()
        P.TextAlignment = TextAlignment.Center
        P.Inlines.Add(Picture)

        Return P
    End Function

    ''' <summary>
    ''' Builds a generic table from a DataTable: equal star-width columns, a header row of column
    ''' names, and one row per DataRow showing each value's ToString text, so a DBNull value shows
    ''' as empty.
    ''' </summary>
    Public Function GetTabelle(Daten As DataTable) As Table
        Dim Tabelle As New Table
        '//Formatierung der Tabelle laden
        Tabelle.Style = New Style(GetType(Table), CType(Me.TryFindResource("Tabelle"), Style))
        'Beim erstellen der Tabelle zwingend angeben: wird später benötigt
        Tabelle.RowGroups.Add(New TableRowGroup)
        '------------------------------------------
        '//Spalten erstellen
        For i = 0 To Daten.Columns.Count - 1
            Tabelle.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
        Next
        '------------------------------------------
        '//Spaltenkopf
        Tabelle.RowGroups(0).Rows.Add(New TableRow)
        Dim TableRow As TableRow = Tabelle.RowGroups(0).Rows(0)
        '//Spalten erstellen
        For i = 0 To Daten.Columns.Count - 1
            Dim TableInline As Run
            Dim TableCell As TableCell

            TableInline = New Run With {.Style = New Style(GetType(Run), CType(Me.TryFindResource("TabellenSpaltenKopfTextStyle"), Style)), .Text = Daten.Columns(i).ColumnName}

            TableCell = New TableCell
            TableCell.Blocks.Add(New Paragraph(TableInline))
            TableCell.Style = New Style(GetType(TableCell), CType(Me.TryFindResource("TabellenSpaltenKopf"), Style))
            TableRow.Cells.Add(TableCell)
        Next

        For Each D As DataRow In Daten.Rows
            '//Hinzufügen
            Tabelle.RowGroups(0).Rows.Add(New TableRow)
            ' Every row gets the "TabellenNormalTextZeile" style, assigned inside the cell loop. A
            ' DataTable with no columns therefore leaves its rows unstyled and empty.
            TableRow = Tabelle.RowGroups(0).Rows(Tabelle.RowGroups(0).Rows.Count - 1)

            For Each C As DataColumn In Daten.Columns
                '//Wert 
                Dim PropertyValue As String = D(C.ColumnName).ToString
                '//Wert Formatieren

                TableRow.Style = New Style(GetType(TableRow), CType(Me.TryFindResource("TabellenNormalTextZeile"), Style))
                '//Neues Untersten Knoten erstellen
                Dim TableInline As New Run(PropertyValue)
                Dim TableCell As New TableCell(New Paragraph(TableInline))
                TableCell.Style = New Style(GetType(TableCell), CType(Me.TryFindResource("TabellenZelleInhalt"), Style))
                '//In den Übergeordneten Knoten hinzufügen
                TableRow.Cells.Add(TableCell)
            Next
        Next

        Return Tabelle
    End Function

    ''' <summary>
    ''' The heading run is based on the "Seitenüberschrift" style, which the constructor set to bold
    ''' size 18 unless OverrideStyles has replaced it.
    ''' </summary>
    Public Function GetSeitenÜberschrift(Text As String) As Paragraph
        Dim P = New Paragraph()
        P.TextAlignment = TextAlignment.Center

        Dim Run As Run
        Run = New Run
        Run.Style = New Style(GetType(Run), CType(Me.TryFindResource("Seitenüberschrift"), Style))

        Run.Text = Text

        P.Inlines.Add(Run)

        Return P
    End Function
End Class
End Namespace
