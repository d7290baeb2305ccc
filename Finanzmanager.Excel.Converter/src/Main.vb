' Exports a dictionary of years to an XML, CSV or XLSX file, chosen by the extension of the target
' path. Each year maps to an ordered dictionary of DataTables keyed by month.
' ExportDataTable2Excel deletes any existing file and stores the path and data in properties. It
' then dispatches to CreateXML, CreateCSV or CreateXLSX, which read those properties, so it must
' run first. The outcome is reported through the CreationSuccessful or CreationFailed events.
' MonthCreationSuccessful fires per month: it is forwarded from the XML and CSV helpers'
' MonthCreated events, or raised directly for XLSX.
Imports System.IO
Imports System.Text

Public Class Main
    Implements Finanzmanager.Contracts.Export.IExcel

    Private Property ExcelFilePath As String
    Private Property ExcelData As Dictionary(Of String, Dictionary(Of String, Object))
    Private Property ExcelSourceDataTable As DataTable
    Private Property ExcelMonat As String
    Private WithEvents XMLClass As XML
    Private WithEvents CSVClass As CSV
    Private OleDBConnectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<DATEINAME>;Extended Properties=""Excel 8.0;HDR=YES"""

    Public Event CreationFailed() Implements Contracts.Export.IExcel.CreationFailed
    Public Event CreationSuccessful() Implements Contracts.Export.IExcel.CreationSuccessful
    Public Event MonthCreationSuccessful() Implements Contracts.Export.IExcel.MonthCreationSuccessful

    Public Function ExportDataTable2Excel(ByVal Filename As String, ByVal Values As Dictionary(Of String, Dictionary(Of String, Object)), Optional ByVal CSVForEachYear As Boolean = True) As Boolean Implements Contracts.Export.IExcel.ExportDataTable2Excel
        ExcelFilePath = Filename
        ' Dir returns an empty string when the file does not exist, so only an existing file is
        ' deleted. This lets the CSV path open the combined file with OpenOrCreate without
        ' leftover content.
        If Dir(ExcelFilePath) <> "" Then
            Try
                Kill(ExcelFilePath)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
                Return False
            End Try
        End If
        ExcelData = Values
        ' Any other extension raises no event at all.
        Select Case Path.GetExtension(ExcelFilePath).ToLower
            Case ".xml"
                If CreateXML() Then
                    RaiseEvent CreationSuccessful()
                Else
                    RaiseEvent CreationFailed()
                End If
            Case ".csv"
                If CreateCSV(CSVForEachYear) Then
                    RaiseEvent CreationSuccessful()
                Else
                    RaiseEvent CreationFailed()
                End If
            Case ".xlsx"
                If CreateXLSX() Then
                    RaiseEvent CreationSuccessful()
                Else
                    RaiseEvent CreationFailed()
                End If
        End Select
        ' True is returned whenever the old file could be removed, even if creation failed, so
        ' callers must watch the events for the real result.
        Return True
    End Function

    Private Function CreateXML() As Boolean
        XMLClass = New XML()
        Try
            If Not XMLClass.CreateXML(ExcelFilePath) Then
                Return False
            End If
            For Each Jahr As String In ExcelData.Keys
                ' Row 1 holds the headers, and each month advances by two. With three months,
                ' month names and entries go to rows 3, 5 and 7, with the name in column 2.
                Dim intRow As Integer = 1
                Dim ValueDictionary As Dictionary(Of String, Object) = ExcelData(Jahr)
                If Not XMLClass.CreateWorksheet(ExcelFilePath, Jahr) Then
                    Return False
                End If

                ' Headers come from the first month's table, so each year needs at least one
                ' entry. An empty year ends in the catch block.
                If Not XMLClass.CreateTableHeaders(DirectCast(ValueDictionary(ValueDictionary.Keys(0)), DataTable), ExcelFilePath, Jahr) Then
                    Return False
                End If

                For Each key As String In ValueDictionary.Keys
                    intRow += 2
                    If Not XMLClass.CreateMonatsname(key, ExcelFilePath, intRow, 2, Jahr) Then
                        Return False
                    End If
                    If XMLClass.CreateEntries(ExcelFilePath, intRow, DirectCast(ValueDictionary(key), DataTable), Jahr) = False Then
                        Return False
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Private Function CreateCSV(ByVal CSVForEachYear As Boolean) As Boolean
        Try
            CSVClass = New CSV(CSVForEachYear)
            Dim LstContent As New List(Of String)
            Dim TableHeaderCreated As Boolean = False
            For Each Jahr As String In ExcelData.Keys
                Dim values As Dictionary(Of String, Object) = ExcelData(Jahr)
                If Not TableHeaderCreated Then
                    If Not CSVClass.CreateTableHeaders(LstContent, DirectCast(values(values.Keys(0)), DataTable)) Then
                        Return False
                    End If
                    TableHeaderCreated = True
                End If

                ' Only the combined file needs a year caption to separate the years. Per-year
                ' files carry the year in their name.
                If Not CSVForEachYear Then
                    If Not CSVClass.CreateCaption(LstContent, Jahr) Then
                        Return False
                    End If
                End If

                For Each key As String In values.Keys
                    If Not CSVClass.CreateCaption(LstContent, key) Then
                        Return False
                    End If

                    If Not CSVClass.CreateMonthContent(LstContent, DirectCast(values(key), DataTable)) Then
                        Return False
                    End If
                Next
                If CSVForEachYear Then
                    ' For target C:\out\data.csv and year key X, this produces C:\out\data_X.csv.
                    Dim YearFilePath As String = Path.GetDirectoryName(ExcelFilePath) & "\" & Path.GetFileNameWithoutExtension(ExcelFilePath) & "_" & Jahr & ".csv"
                    ' FileMode.Create truncates a file left from an earlier export of the same
                    ' year.
                    Using fs As New FileStream(YearFilePath, FileMode.Create, FileAccess.ReadWrite, FileShare.Write)
                        Using fw As New StreamWriter(fs, Encoding.Default)
                            For Each line As String In LstContent
                                fw.WriteLine(line)
                            Next
                        End Using
                    End Using
                    ' Clearing the list keeps one year's lines out of the next year's file.
                    LstContent.Clear()
                    TableHeaderCreated = False
                End If
            Next

            If Not CSVForEachYear Then
                ' OpenOrCreate does not truncate, but the target was deleted at the start of the
                ' export, so writing begins on an empty file.
                Using fs As New FileStream(ExcelFilePath, FileMode.OpenOrCreate)
                    Using fw As New StreamWriter(fs, Encoding.Default)
                        For Each line As String In LstContent
                            fw.WriteLine(line)
                        Next
                    End Using
                End Using
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Private Function CreateXLSX() As Boolean
        Try
            Using objXLSX As New XLSX.Workbook
                Dim ListOfYears As List(Of String) = ExcelData.Keys.ToList
                ListOfYears.ForEach(Sub(lYear As String)
                                        objXLSX.WorkSheets.Add(lYear)
                                        Dim objWorksheet As XLSX.Worksheet = objXLSX.WorkSheets(lYear)
                                        Dim ValueDictionary As Dictionary(Of String, Object) = ExcelData(lYear)
                                        Dim intRow As Integer = 1

                                        ' Header names come from the first month's table. Each
                                        ' cell's column index is the column's position in that
                                        ' table, counting the skipped ID column, so a skipped ID
                                        ' leaves an empty column at its index.
                                        Dim ColumnNames As DataTable = DirectCast(ValueDictionary(ValueDictionary.Keys(0)), DataTable)
                                        For Each ValueColumn As DataColumn In ColumnNames.Columns
                                            If String.Equals(ValueColumn.ColumnName, "ID", StringComparison.InvariantCultureIgnoreCase) Then Continue For
                                            objWorksheet.CellCollection(intRow, ColumnNames.Columns.IndexOf(ValueColumn)).Value = ValueColumn.ColumnName
                                        Next

                                        For Each Entry As String In ValueDictionary.Keys
                                            Dim DtValueTable As DataTable = DirectCast(ValueDictionary(Entry), DataTable)

                                            ' Each data row moves one row down from the header or
                                            ' the previous row.
                                            For Each CurrentRow As DataRow In DtValueTable.Rows
                                                intRow += 1
                                                For Each CurrentColumn As DataColumn In DtValueTable.Columns
                                                    If String.Equals(CurrentColumn.ColumnName, "ID", StringComparison.InvariantCultureIgnoreCase) Then Continue For
                                                    objWorksheet.CellCollection(intRow, DtValueTable.Columns.IndexOf(CurrentColumn)).Value = CurrentRow(CurrentColumn)
                                                Next
                                            Next
                                            ' The extra increment leaves one blank row between
                                            ' months. A header in row 1 and a two-row month give
                                            ' rows 2 and 3, row 4 stays empty, and the next month
                                            ' starts at row 5.
                                            intRow += 1
                                            ' Raised here directly, because the XLSX path uses no
                                            ' helper class that has a MonthCreated event.
                                            RaiseEvent MonthCreationSuccessful()
                                        Next
                                    End Sub)
                ' The workbook is saved only after every year has become a worksheet. Any
                ' exception before this point leaves no file.
                objXLSX.Save(Me.ExcelFilePath)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles go through the WithEvents fields, so these forwarders fire for the instance created
    ''' by the most recent CreateXML or CreateCSV call.
    ''' </summary>
    Private Sub MonthCreatedXML() Handles XMLClass.MonthCreated
        RaiseEvent MonthCreationSuccessful()
    End Sub

    Private Sub MonthCreatedCSV() Handles CSVClass.MonthCreated
        RaiseEvent MonthCreationSuccessful()
    End Sub

    Public ReadOnly Property CanCreateXLSX As Boolean Implements Contracts.Export.IExcel.CanCreateXLSX
        Get
            ' Availability is decided entirely by XLSX.Zip, and a new instance is created on every
            ' read.
            Dim T As New XLSX.Zip()
            Return T.CanCreateXLSX
        End Get
    End Property
End Class
