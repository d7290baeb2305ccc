Imports System.Data.OleDb
Imports Contracts.Database

''' <summary>
''' Each method opens its own OleDbConnection from the given string, runs its SQL, returns True on
''' success, wraps any exception with the method name, and closes the connection in Finally.
''' </summary>
Public Class TabelleBearbeiten

    Public Function DeleteTable(ByVal ConnectionString As String, ByVal Table As ITable.Table) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Dim Command As New OleDbCommand()
        Try
            Connection.Open()
            With Command
                .CommandType = CommandType.Text
                .CommandText = "DROP TABLE " & Table.Name
                .Connection = Connection
                ' With a two-second timeout, a drop held up by a lock fails quickly and is
                ' reported as an exception.
                .CommandTimeout = 2
            End With
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [DeleteTable]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts every row of Values with one INSERT per row, using the DataTable's column names as
    ''' field names and one parameter per column; rows inserted before a failing one stay in the
    ''' table.
    ''' </summary>
    Public Function InsertLine(ByVal ConnectionString As String, ByVal Table As ITable.Table, ByVal Values As DataTable) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Dim Command As New OleDbCommand()
        With Command
            .CommandType = CommandType.Text
            .Connection = Connection
        End With
        Dim CommandString = String.Empty
        Try
            Connection.Open()

            If Values.Columns.Count <= 0 Then Throw New Exception("No Columns set!")
            If Values.Rows.Count <= 0 Then Throw New Exception("No Rows set!")

            For Each Column As DataColumn In Values.Columns
                Dim Param As String = Column.ColumnName
                CommandString &= Param
                ' A comma follows every column except the last, so columns A and B give "A,B" and
                ' the command "INSERT INTO T(A,B) Values (A,B)".
                If Values.Columns.IndexOf(Column) < (Values.Columns.Count - 1) Then
                    CommandString &= ","
                End If
            Next

            Command.CommandText = "INSERT INTO " & Table.Name & "(" & CommandString & ")" & " Values (" & CommandString & ")"

            ' OleDb binds parameters by their order, not their names, so parameters are added in
            ' the same column order as the field list.
            For Each Row As DataRow In Values.Rows
                ' The parameters are cleared for each row, so each execution sees exactly one
                ' parameter per column, holding that row's values.
                Command.Parameters.Clear()
                For Each Column As DataColumn In Values.Columns
                    ' The OleDbType comes from Converter.FromSystemTypeToOleDbType, so a column
                    ' whose DataType has no mapping fails here with "DataType Not Supported".
                    Command.Parameters.Add(Column.ColumnName.ToString, Converter.FromSystemTypeToOleDbType(Column.DataType)).Value = Row(Column)
                Next
                Command.ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [InsertLine]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds each column of Table.Spalten that TabellePrüfen.ColumnExists reports as missing,
    ''' checking one column at a time by passing a copy of the table that holds only that column.
    ''' Existing columns are skipped, and the result is True even when nothing was added.
    ''' </summary>
    Public Function AddColumn(ByVal ConnectionString As String, ByVal Table As ITable.Table) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Dim Command As New OleDbCommand()
        Try
            Dim TabellePrüfen As New TabellePrüfen()
            For Each Column In Table.Spalten
                Dim singleColumn As New List(Of ITable.Table.Column) From {Column}
                If TabellePrüfen.ColumnExists(ConnectionString, New ITable.Table With {.Name = Table.Name, .Spalten = singleColumn}) = False Then
                    With Command
                        .CommandType = CommandType.Text
                        .CommandText = "ALTER TABLE " & Table.Name & " ADD COLUMN " & Column.Name & " " & Column.Typ
                        .Connection = Connection
                        .CommandTimeout = 2
                    End With
                    ' The connection is opened only when a column has to be added and is closed
                    ' again after each ALTER TABLE, so ColumnExists always runs while this
                    ' connection is closed.
                    If Connection.State <> ConnectionState.Open Then Connection.Open()
                    Command.ExecuteNonQuery()
                    If Connection.State = ConnectionState.Open Then Connection.Close()
                End If
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [AddColumn]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs one UPDATE per UpdateValues entry on a single open connection; entries already executed
    ''' stay applied if a later one fails.
    ''' </summary>
    Public Function UpdateLine(ByVal ConnectionString As String, ByVal Table As ITable.Table, ByVal Values As List(Of ITable.UpdateValues)) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Dim Command As New OleDbCommand()
        Try
            Connection.Open()
            Command.Connection = Connection

            If Values.Count <= 0 Then Throw New Exception("No Values set!")
            For Each UpdateValue In Values
                Dim CommandString = "UPDATE " & Table.Name & " SET "
                Command.Parameters.Clear()
                For Each Value In UpdateValue.Content
                    ' Each column is set from a parameter named after it, added in the same order,
                    ' so Content A, B gives "UPDATE T SET A=@A,B=@B" with parameters @A then @B.
                    CommandString &= Value.Column & "=@" & Value.Column
                    Command.Parameters.AddWithValue("@" & Value.Column, Value.NewValue)
                    If UpdateValue.Content.IndexOf(Value) < (UpdateValue.Content.Count - 1) Then CommandString &= ","
                Next

                Dim Where As String = String.Empty
                ' A blank or whitespace Where adds no clause, so the update applies to every row;
                ' a Nothing Where fails on Trim.
                If String.IsNullOrEmpty(UpdateValue.Where.Trim) = False Then
                    If Where.StartsWith(" ") = False Then
                        Where = " Where " & UpdateValue.Where
                    Else
                        Where = " Where" & UpdateValue.Where
                    End If
                End If

                Command.CommandText = CommandString & Where
                Command.ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateLine]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows that match the caller's WHERE text, which is inserted into the statement as
    ''' given; a blank or whitespace Where deletes every row, and a Nothing Where fails on Trim.
    ''' </summary>
    Public Function DeleteLine(ByVal ConnectionString As String, ByVal Table As ITable.Table, ByVal [Where] As String) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Dim Command As New OleDbCommand()
        Try
            Connection.Open()
            Command.Connection = Connection

            If String.IsNullOrEmpty(Table.Name) Then Throw New Exception("No Tablename set!")
            Dim CommandString As String

            Dim WhereClause As String = String.Empty
            If String.IsNullOrEmpty([Where].Trim) = False Then
                If WhereClause.StartsWith(" ") = False Then
                    WhereClause = " Where " & [Where]
                Else
                    WhereClause = " Where" & [Where]
                End If
            End If

            CommandString = "DELETE FROM " & Table.Name & WhereClause
            Command.CommandText = CommandString
            Command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [DeleteLine]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

End Class
