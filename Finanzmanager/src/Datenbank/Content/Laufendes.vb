' Copies a user's recurring costs and recurring income into a month table, and wraps row reads,
' deletes, updates and inserts on a named table. LaufendesInMonatÜbernehmen reads both source
' tables through GetAllContent, which turns each row into a Record tagged as cost or income by
' table name. It then hands each list, with month and year, to the injected MonatSchreiben. All
' database access goes through the injected ITable. GetAllContent and Delete show a message and
' rethrow a wrapped exception, while Update, both InsertInto overloads and
' LaufendesInMonatÜbernehmen report failure by returning False after the global handler.
Imports Contracts.Database


Namespace Finanzmanager.Datenbank.Content
Public Class Laufendes
    ''' <summary>
    ''' Set once in the constructor and used by every method except LaufendesInMonatÜbernehmen's
    ''' final write step.
    ''' </summary>
    Private Property TableManager As ITable
    ''' <summary>
    ''' Used only by LaufendesInMonatÜbernehmen to write the collected records into the month table.
    ''' </summary>
    Private Property MonthWriter As MonatSchreiben

    Public Sub New(ByVal TableManagement As ITable, ByVal WriteMonth As MonatSchreiben)
        TableManager = TableManagement
        MonthWriter = WriteMonth
    End Sub


#Region "Functions"

    ''' <summary>
    ''' Returns True when both reads and both writes finish without an exception. The Boolean
    ''' results of MonthWriter.InsertInto are not checked, so only an exception leads to False.
    ''' Costs are written before income, so an exception in the second write leaves the first
    ''' write's rows in place.
    ''' </summary>
    Public Function LaufendesInMonatÜbernehmen(ByVal ConnectionString As String, ByVal User As PrivateTypes.Class.User, ByVal Monat As Byte, ByVal Jahr As String) As Boolean
        Try
            ' These table names must match the literal checked in GetAllContent, because that
            ' check decides whether a record is tagged as cost or income.
            Dim FixkostenList As List(Of PrivateTypes.Class.Record) = GetAllContent(ConnectionString, User, New ITable.Table With {.Name = "laufende_Kosten"})
            Dim FixBezügeList As List(Of PrivateTypes.Class.Record) = GetAllContent(ConnectionString, User, New ITable.Table With {.Name = "laufende_Einnahmen"})

            MonthWriter.InsertInto(ConnectionString, Monat, Jahr, FixkostenList)
            MonthWriter.InsertInto(ConnectionString, Monat, Jahr, FixBezügeList)

            Return True
        Catch ex As Exception
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

    Public Function GetAllContent(ByVal ConnectionString As String, ByVal User As PrivateTypes.Class.User, ByVal Table As ITable.Table) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As New List(Of PrivateTypes.Class.Record)
            Dim iRecord As PrivateTypes.Class.Record

            ' The table name is concatenated straight into the SQL text, so it must be a plain
            ' table name. UserID is compared against the user's ID as a quoted string.
            Dim ds As DataSet = TableManager.ReadTable(ConnectionString, "Select * From " + Table.Name + " Where UserID='" + User.ID.ToString + "'")
            Dim tRead As DataTable = ds.Tables(0)

            ' With no matching rows the loop is skipped and an empty list is returned, never
            ' Nothing.
            If tRead.Rows.Count > 0 Then
                For Each dr As DataRow In tRead.Rows
                    iRecord = New PrivateTypes.Class.Record
                    ' The comparison ignores case, so "LAUFENDE_KOSTEN" also gives
                    ' Fixkosten/Ausgabe. Any other table name, not only laufende_Einnahmen, is
                    ' tagged Fixbezüge/Einnahmen.
                    If LCase("laufende_Kosten") = Table.Name.ToLower Then
                        iRecord.Typ = "Fixkosten"
                        iRecord.Art = "Ausgabe"
                    Else
                        iRecord.Typ = "Fixbezüge"
                        iRecord.Art = "Einnahmen"
                    End If

                    ' Columns are matched by lowercase name. Columns not listed below are ignored,
                    ' and a listed column missing from the result leaves that Record property at
                    ' its default.
                    For Each dc As DataColumn In tRead.Columns
                        With iRecord
                            Select Case dc.ColumnName.ToLower
                                Case LCase("ID")
                                    ' A DBNull ID becomes Nothing, which is the default value of
                                    ' the property's type.
                                    .ID = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), Nothing, CType(dr(dc), Integer))
                                Case LCase("Betrag")
                                    ' The value is turned into a string, parsed as Decimal,
                                    ' formatted with two decimals and parsed back. For example,
                                    ' 7.5 becomes "7.50" and then 7.50. DBNull becomes 0.
                                    .Betrag = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), 0, CType(String.Format("{0:f2}", CDec(CStr(dr(dc)))), Decimal))
                                Case LCase("Verwendungszweck")
                                    .Verwendungszweck = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), "", CType(dr(dc), String))
                                Case LCase("Kategorie")
                                    .Kategorie = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), "", CType(dr(dc), String))
                                Case LCase("KategorieID")
                                    .KategorieID = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), Nothing, CType(dr(dc), Integer))
                                Case LCase("Notiz")
                                    .Notiz = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), "", CType(dr(dc), String))
                                Case LCase("UserID")
                                    .UserID = If(dr(dc).GetType.IsEquivalentTo(GetType(DBNull)), Nothing, CType(dr(dc), Integer))
                            End Select
                        End With
                    Next
                    RecordList.Add(iRecord)
                Next
            End If

            Return RecordList
        Catch ex As Exception
            ' The message is shown before the exception is wrapped with this method's name and
            ' rethrown. A call from LaufendesInMonatÜbernehmen then catches it and returns False.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Nothing)
            ex = Funktionen.Allgemeines.CreateNewException("Function [GetAllContent]", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Where is passed to DeleteLine unchanged, and the result is DeleteLine's own Boolean.
    ''' </summary>
    Public Function Delete(ByVal ConnectionString As String, ByVal Where As String, ByVal ZielTabelle As String) As Boolean
        Try
            Dim bol As Boolean = TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = ZielTabelle}, Where)
            Return bol
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Nothing)
            ex = Funktionen.Allgemeines.CreateNewException("Function [Delete]", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A Nothing or empty Values list counts as success without touching the database. Otherwise
    ''' True means only that UpdateLine did not throw.
    ''' </summary>
    Public Function Update(ByVal ConnectionString As String, ByVal ZielTabelle As String, ByVal Values As List(Of ITable.UpdateValues)) As Boolean
        Try
            If IsNothing(Values) OrElse Values.Count <= 0 Then Return True
            TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = ZielTabelle}, Values)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

    Public Overloads Function InsertInto(ByVal ConnectionString As String, ByVal Values As List(Of PrivateTypes.Class.Record), ByVal Zieltabelle As String) As Boolean
        Try
            If IsNothing(Values) OrElse Values.Count <= 0 Then
                Return True
            End If

            ' Only these six column names are handed to RecordToDataTable, so ID, Typ and Art are
            ' not part of the insert.
            Dim ColumnList As New List(Of String)
            ColumnList.Add("Verwendungszweck")
            ColumnList.Add("Betrag")
            ColumnList.Add("Notiz")
            ColumnList.Add("UserID")
            ColumnList.Add("Kategorie")
            ColumnList.Add("KategorieID")
            Dim DataTabelleì As DataTable = Funktionen.Converter.RecordToDataTable(Values, ColumnList)

            ' If the converter yields no rows, nothing is inserted and the call still reports
            ' success.
            If Not DataTabelleì.Rows.Count > 0 Then Return True
            TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = Zieltabelle}, DataTabelleì)
            Return True
        Catch ex As Exception
            MsgBox(ex)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-record counterpart of the list overload. Its column list must be kept identical to
    ''' the one above, or the two paths write different columns.
    ''' </summary>
    Public Overloads Function InsertInto(ByVal ConnectionString As String, ByVal Values As PrivateTypes.Class.Record, ByVal Zieltabelle As String) As Boolean
        Try
            If IsNothing(Values) Then
                Return True
            End If

            Dim ColumnList As New List(Of String)
            ColumnList.Add("Verwendungszweck")
            ColumnList.Add("Betrag")
            ColumnList.Add("Notiz")
            ColumnList.Add("UserID")
            ColumnList.Add("Kategorie")
            ColumnList.Add("KategorieID")
            Dim DataTabelleì As DataTable = Funktionen.Converter.RecordToDataTable(Values, ColumnList)

            If Not DataTabelleì.Rows.Count > 0 Then Return True
            TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = Zieltabelle}, DataTabelleì)
            Return True
        Catch ex As Exception
            MsgBox(ex)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

#End Region


End Class
End Namespace
