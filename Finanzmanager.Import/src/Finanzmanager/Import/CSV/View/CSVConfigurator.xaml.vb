' A WPF window that loads a delimited text file from the path given to its constructor, shows its
' raw columns in a list view, and converts the rows into a fixed-schema DataTable once the user
' has mapped raw columns to target fields. The read button runs ReadFile, which calls
' ConvertCSVToDataTable to build string columns named C1..Cn. It then creates one AssignControl
' per raw column and enables steps 2 and 3. The convert button checks the mappings and passes the
' raw table in _CSVDataTable to ConvertDataTable, which uses ParseAmount for amounts. The caller
' reads ImportedValues after the window closes; it stays Nothing unless a conversion succeeded.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports FM.Contracts

Namespace Finanzmanager.Import.CSV.View
Public Class CSVConfigurator
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Property Changed"

    ''' <summary>
    ''' In the shown code, only the isGrpBoxStep23Enabled setter raises this event; Delimiter,
    ''' SkipFirstRow and the other auto-properties change without notifying bindings.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

#Region "Fields"

    Private _FilePath As String = String.Empty
    Private _isGrpBoxStep2Enabled As Boolean = False
    Private _LastDataGridViewComboBox As System.Windows.Forms.ComboBox

#End Region

#Region "DataTables"

    ''' <summary>
    ''' Holds the raw table built by the last read, with untyped columns C1..Cn. Before any read,
    ''' AssignControls is empty, so the convert handler stops at its no-mapping message before this
    ''' field is used.
    ''' </summary>
    Private _CSVDataTable As DataTable

#End Region

#Region "Properties"

#Region "Translations"

    ''' <summary>
    ''' Each caption property picks English or German text through UseEnglish. Because UseEnglish
    ''' returns False, the bindings always get the German text.
    ''' </summary>
    Public ReadOnly Property WindowTitle As String
        Get
            Return If(UseEnglish, "CSV Configuration", "CSV Einstellungen")
        End Get
    End Property

    Public ReadOnly Property TxtDelimiterText As String
        Get
            Return If(UseEnglish, "Delimiter:", "Trennzeichen:")
        End Get
    End Property

    Public ReadOnly Property BtnReadFile As String
        Get
            Return If(UseEnglish, "Read file", "Datei einlesen")
        End Get
    End Property

    Public ReadOnly Property BtnConvertFile As String
        Get
            Return If(UseEnglish, "Convert file", "Datei konvertieren")
        End Get
    End Property

    Public ReadOnly Property GrpBoxStep1 As String
        Get
            Return If(UseEnglish, "Step 1: Read file", "Schritt 1: Datei einlesen")
        End Get
    End Property

    Public ReadOnly Property GrpBoxStep2 As String
        Get
            Return If(UseEnglish, "Step 2: Assign columns", "Schritt 2: Spalten zuordnen")
        End Get
    End Property

    Public ReadOnly Property GrpBoxStep3 As String
        Get
            Return If(UseEnglish, "Step 3: Convert file", "Schritt 3: Datei umwandeln")
        End Get
    End Property

    Public ReadOnly Property ChcIgnoreFirst As String
        Get
            Return If(UseEnglish, "Ignore first line?", "Erste Zeile auslassen?")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Set only after a successful conversion, right before the window closes.
    ''' </summary>
    Public Property ImportedValues As DataTable
    ''' <summary>
    ''' An empty delimiter is rejected by the read handler. A delimiter of several characters works
    ''' as one literal separator because ConvertCSVToDataTable escapes the whole string.
    ''' </summary>
    Public Property Delimiter As String = ";"
    Public Property AssignControls As New ObservableCollection(Of AssignControl)

    Private ReadOnly Property UseEnglish As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Read only while a file is being parsed, so a change takes effect on the next read. When
    ''' True, the first line of the file is dropped and never defines columns.
    ''' </summary>
    Public Property SkipFirstRow As Boolean = True

    ''' <summary>
    ''' The setter raises PropertyChanged so that bindings on this flag refresh once a file has been
    ''' read.
    ''' </summary>
    Public Property isGrpBoxStep23Enabled As Boolean
        Get
            Return _isGrpBoxStep2Enabled
        End Get
        Set(value As Boolean)
            _isGrpBoxStep2Enabled = value
            OnPropertyChanged("isGrpBoxStep23Enabled")
        End Set
    End Property

#Region "delegates"

    ''' <summary>
    ''' Target fields for a raw column. Date, Amount, Category, Purpose and Notice map to Datum, Art
    ''' and Betrag, Kategorie, Verwendungszweck and Notiz; NotProvided falls into Case Else and is
    ''' ignored.
    ''' </summary>
    Public Enum Columns
        NotProvided
        [Date]
        Amount
        Category
        Purpose
        Notice
    End Enum

#End Region

#End Region

    ''' <summary>
    ''' DataContext is set to the window itself so the XAML bindings resolve against its properties.
    ''' The file is not opened until the read button is pressed.
    ''' </summary>
    Public Sub New(ByVal FilePath As String)
        InitializeComponent()

        DataContext = Me

        _FilePath = FilePath
    End Sub

    Private Sub BtnReadFile_Click(sender As Object, e As EventArgs)
        If String.IsNullOrEmpty(Delimiter) Then
            MsgBox("No Delimiter set!")
            Return
        End If

        ' ReadFile handles IOException itself by showing its message, so the step flag is set
        ' after it returns.
        ReadFile()

        isGrpBoxStep23Enabled = True
    End Sub

    Private Sub BtnConvertFile_Click(sender As Object, e As EventArgs)
        Try
            Dim assigned = AssignControls.ToList.FindAll(Function(lAssignControl) lAssignControl.isAssigned)
            If IsNothing(assigned) OrElse assigned.Count <= 0 Then
                MsgBox(If(UseEnglish, "No columns are mapped!", "Es wurden keine Spalten zugewiesen!"), MsgBoxStyle.Exclamation)
                Return
            End If

            ' Amount may be mapped only once because each mapping overwrites Art and Betrag.
            ' Category, Purpose and Notice may be mapped several times because their values are
            ' joined.
            If assigned.FindAll(Function(lAssignControl) lAssignControl.SelectedValue = Columns.Amount).Count() > 1 Then
                MsgBox(If(UseEnglish, "The amount has been mapped more than once!", "Der Betrag wurde mehrmals zugeordnet!"), MsgBoxStyle.Exclamation)
                Return
            End If

            ' If conversion throws, the exception is rethrown, Close is not reached and
            ' ImportedValues keeps its earlier value.
            ImportedValues = ConvertDataTable(_CSVDataTable, assigned)
            Close()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the target schema and fills one destination row per source row. For each source cell,
    ''' it looks up the mapping whose ColumnName matches the raw column name, and skips unmapped
    ''' cells. ID and Status are created but not filled here, so they stay DBNull.
    ''' </summary>
    Private Function ConvertDataTable(ByVal Source As DataTable, ByVal Assigned As List(Of AssignControl)) As DataTable
        Try
            If IsNothing(Source) Then Throw New Exception("Destination ist null!")

            Dim Destination As New DataTable
            With Destination.Columns
                Dim id As New DataColumn
                id.ColumnName = "ID"
                id.DataType = GetType(Integer)
                .Add(id)

                Dim Verwendungszweck As New DataColumn
                Verwendungszweck.ColumnName = "Verwendungszweck"
                Verwendungszweck.DataType = GetType(String)
                .Add(Verwendungszweck)

                Dim Kategorie As New DataColumn
                Kategorie.ColumnName = "Kategorie"
                Kategorie.DataType = GetType(String)
                .Add(Kategorie)

                Dim Datum As New DataColumn
                Datum.ColumnName = "Datum"
                Datum.DataType = GetType(DateTime)
                .Add(Datum)

                Dim Art As New DataColumn
                Art.ColumnName = "Art"
                Art.DataType = GetType(String)
                .Add(Art)

                Dim Betrag As New DataColumn
                Betrag.ColumnName = "Betrag"
                Betrag.DataType = GetType(Decimal)
                .Add(Betrag)

                Dim Notiz As New DataColumn
                Notiz.ColumnName = "Notiz"
                Notiz.DataType = GetType(String)
                .Add(Notiz)

                Dim Status As New DataColumn
                Status.ColumnName = "Status"
                Status.DataType = GetType(String)
                .Add(Status)
            End With

            For Each Zeile As DataRow In Source.Rows
                Dim NewRow As DataRow = Destination.NewRow()

                For Each Spalte As DataColumn In Source.Columns
                    ' Raw columns are named C1..Cn in ConvertCSVToDataTable, and ReadFile gives
                    ' each AssignControl the same name, so the lookup matches by that name.
                    Dim Assigns As AssignControl = Assigned.Find(Function(lAssignControl) lAssignControl.ColumnName = Spalte.ColumnName)
                    If IsNothing(Assigns) Then Continue For
                    Select Case Assigns.SelectedValue
                        Case Columns.Amount
                            ' A blank or missing amount, such as in an empty line, leaves Art and
                            ' Betrag empty.
                            If String.IsNullOrWhiteSpace(Zeile(Spalte).ToString) Then Continue For
                            Dim Amount As Decimal = ParseAmount(Zeile(Spalte))
                            ' Example: "-12,50" gives Amount -12.50, so Art becomes the Ausgabe
                            ' resource and Betrag 12.50. An amount of zero counts as Einnahmen.
                            NewRow("Art") = If(Amount < 0, My.Resources.Ausgabe, My.Resources.Einnahmen)
                            NewRow("Betrag") = Math.Abs(Amount)
                        Case Columns.Category
                            ' The first mapped value is stored without a separator, and later ones
                            ' are preceded by a space. With C3 "Lebensmittel" and C4 "Markt" both
                            ' mapped to Category, the result is "Lebensmittel Markt".
                            NewRow("Kategorie") += If(String.IsNullOrWhiteSpace(NewRow("Kategorie").ToString), Zeile(Spalte), " " & Zeile(Spalte))
                        Case Columns.Date
                            ' Double quotes are stripped because the splitter leaves quoted fields
                            ' intact. IsDate and CDate use the current culture, and a value that
                            ' does not parse becomes Now, the current date and time.
                            Dim Datum As String = Zeile(Spalte).ToString().Trim.Replace(ChrW(34), "")
                            NewRow("Datum") = If(Not IsDate(Datum), Now, CDate(Datum))
                        Case Columns.Notice
                            ' Notice values are joined with a line break rather than a space.
                            NewRow("Notiz") += If(String.IsNullOrWhiteSpace(NewRow("Notiz").ToString), Zeile(Spalte), vbNewLine & Zeile(Spalte))
                        Case Columns.Purpose
                            NewRow("Verwendungszweck") += If(String.IsNullOrWhiteSpace(NewRow("Verwendungszweck").ToString), Zeile(Spalte), " " & Zeile(Spalte))
                        Case Else : Continue For
                    End Select
                Next

                Destination.Rows.Add(NewRow)
            Next

            Return Destination
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Keeps only digits, the current culture's currency decimal separator and minus signs, then
    ''' converts the result with CDec. Under de-DE, "-1.234,56 €" becomes "-1234,56", which is
    ''' -1234.56. A cell with no digits leaves an empty string, and CDec throws.
    ''' </summary>
    Private Function ParseAmount(ByVal Value As String) As Decimal
        Dim TempValue As String = String.Empty

        'unerwünschte Zeichen entfernen
        Dim CurrentChar As String
        For Each Character As Char In Value.ToCharArray
            CurrentChar = Character
            If IsNumeric(CurrentChar) Then
                TempValue += CurrentChar
            End If
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = CurrentChar Then
                TempValue += CurrentChar
            End If
            If CurrentChar = "-" Then
                TempValue += CurrentChar
            End If
        Next

        Return CDec(TempValue)
    End Function

    ''' <summary>
    ''' Reads until Peek reports the end of the stream. The first kept line defines the column
    ''' count, C1..Cn. A later line with more fields drops the extra ones, and a shorter line leaves
    ''' the remaining cells DBNull. Example: after "a;b;c", the line "x;y;z;w" loses "w". Quotes are
    ''' not treated specially, so a delimiter inside quotes also splits. The reader is closed before
    ''' returning.
    ''' </summary>
    Private Function ConvertCSVToDataTable(ByVal StreamReader As StreamReader) As DataTable
        Try
            Dim DataTable As New DataTable

            Dim IsSettingColumns As Boolean = True
            Dim IsFirstRow As Boolean = True
            Dim Line As String
            While StreamReader.Peek <> -1
                Line = StreamReader.ReadLine
                Dim DataRow As DataRow = DataTable.NewRow
                Dim ColumnIndex As Integer = 0

                If SkipFirstRow AndAlso IsFirstRow Then
                    IsFirstRow = False
                    Continue While
                End If

                DataTable.Rows.Add(DataRow)

                ' Delimiter is escaped for Regex.Split, so "|" or "." splits on itself like ";".
                For Each Column As String In System.Text.RegularExpressions.Regex.Split(Line, Regex.Escape(Me.Delimiter))
                    ColumnIndex += 1

                    If IsSettingColumns Then
                        DataTable.Columns.Add(New DataColumn() With {.ColumnName = "C" & ColumnIndex})
                    End If

                    ' After the first kept line, no columns are added, so this check is what
                    ' discards fields beyond the established count.
                    If DataTable.Columns.Contains("C" & ColumnIndex) Then
                        DataRow(DataTable.Columns.Item("C" & ColumnIndex).ColumnName) = Column
                    End If
                Next
                ColumnIndex = 0
                ' Columns are created only while the first kept line is split.
                IsSettingColumns = False
            End While

            StreamReader.Close()

            Return DataTable
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens the file read-only and builds the raw table. It then replaces the mappings with one
    ''' new AssignControl per raw column and gives the list view a GridView with one column per raw
    ''' column, bound by column name. Only an exception whose exact type is IOException is shown as
    ''' a message; subclasses and all other exceptions are rethrown.
    ''' </summary>
    Private Sub ReadFile()
        Try
            Dim FileStream As New FileStream(_FilePath, FileMode.Open, FileAccess.Read)
            ' Encoding.Default reads the file in the system's ANSI code page, as the MT940 importer
            ' does, so umlauts and the euro sign arrive as written.
            Dim StreamReader As New StreamReader(FileStream, Encoding.Default)

            If IsNothing(StreamReader) Then Throw New Exception("Stream is null!")

            _CSVDataTable = ConvertCSVToDataTable(StreamReader)

            'add Column Values to grid
            Dim View As New GridView()
            ' A file read again gets its own column mappings in place of the earlier ones.
            AssignControls.Clear()

            For Each Spalte As DataColumn In _CSVDataTable.Columns
                AssignControls.Add(New AssignControl(Spalte.ColumnName))

                Dim GridViewColumn As New GridViewColumn() With {
                    .Width = 130,
                    .Header = Spalte.ColumnName,
                    .DisplayMemberBinding = New Binding(Spalte.ColumnName)
                }

                View.Columns.Add(GridViewColumn)
            Next

            LstVwCSVValues.View = View
            LstVwCSVValues.DataContext = _CSVDataTable

            ' An empty Binding binds ItemsSource to the list view's DataContext, which is the raw
            ' DataTable, so its rows become the items.
            LstVwCSVValues.SetBinding(ItemsControl.ItemsSourceProperty, New Binding)
        Catch ex As Exception
            If ex.GetType.Equals(GetType(IOException)) Then
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Else
                Throw
            End If
        End Try
    End Sub
End Class
End Namespace
