' Runs a SELECT over OleDb and hands back the rows as a DataSet, either for a whole named table or
' for query text supplied by the caller. Each call opens its own connection, fills the DataSet
' through a data adapter and closes the connection in Finally, so the returned DataSet holds no
' open connection. Failures are rethrown with the function name added to the message and the
' original kept as inner exception.
Imports System.Data.OleDb

Public Class TabelleLesen

    Public Function ReadTable(ConnectionString As String, Table As Contracts.Database.ITable.Table) As System.Data.DataSet
        Dim connection As New OleDbConnection(ConnectionString)

        Try
            connection.Open()
            Dim query As String = "Select * From " + Table.Name
            Dim command As New OleDbCommand
            command.CommandText = query
            command.CommandType = CommandType.Text
            command.Connection = connection
            Dim da As New OleDbDataAdapter(command)
            Dim ds As New DataSet
            ' Passing Table.Name gives the filled DataTable that name, so callers can look it up
            ' in ds.Tables by the table's name.
            da.Fill(ds, Table.Name)
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message + vbNewLine + "Function: [ReadTable]", ex)
        Finally
            If connection.State = ConnectionState.Open Then connection.Close()
        End Try
    End Function

    Public Function ReadTable(ConnectionString As String, Query As String) As System.Data.DataSet
        Dim connection As New OleDbConnection(ConnectionString)

        Try
            connection.Open()
            Dim command As New OleDbCommand
            command.CommandText = Query
            command.CommandType = CommandType.Text
            command.Connection = connection
            Dim da As New OleDbDataAdapter(command)
            Dim ds As New DataSet
            ' Without a name the adapter uses its default source table name, so the result arrives
            ' as the DataTable called "Table".
            da.Fill(ds)
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message + vbNewLine + "Function: [ReadTable]", ex)
        Finally
            If connection.State = ConnectionState.Open Then connection.Close()
        End Try
    End Function

End Class
