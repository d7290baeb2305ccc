' Checks over OleDb whether a table exists and whether every column listed in a table structure
' exists in it. Both checks compare names case-insensitively through ToLower, so "Kunden" matches
' "KUNDEN". TableExists scans the provider's "Tables" schema rows. ColumnExists runs a schema-only
' SELECT and reads the column names from the reader's schema table. Each method opens and closes
' its own connection and rethrows errors with its function name added.
Imports System.Data.OleDb

Public Class TabellePrüfen


    Public Function TableExists(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean
        Dim connection As New OleDbConnection(ConnectionString)
        Try
            connection.Open()
            ' GetSchema("Tables") yields one row per table the provider reports, with the name in
            ' TABLE_NAME.
            Dim Tabelle As DataTable = connection.GetSchema("Tables")
            For Each o As DataRow In Tabelle.Rows
                If o("TABLE_NAME").ToString.ToLower = Table.Name.ToLower Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message + vbNewLine + "Function: [TableExists]", ex)
        Finally
            If connection.State = ConnectionState.Open Then connection.Close()
        End Try
    End Function

    Public Function ColumnExists(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean
        Dim connection As New OleDbConnection(ConnectionString)
        Dim command As New OleDbCommand 'oder ADOX
        Dim reader As OleDbDataReader
        Dim dt As New ArrayList
        Try
            connection.Open()
            command.CommandType = CommandType.Text
            command.Connection = connection
            ' The schema query gets two seconds; if it times out, the exception is rethrown below
            ' rather than giving False.
            command.CommandTimeout = 2
            command.CommandText = "SELECT * FROM " + Table.Name
            reader = command.ExecuteReader(CommandBehavior.SchemaOnly)
            Dim tabelle As DataTable = reader.GetSchemaTable
            For Each col As Contracts.Database.ITable.Table.Column In Table.Spalten

                Dim z As Boolean = False
                For i As Integer = 0 To tabelle.Rows.Count - 1

                    ' The first field of each GetSchemaTable row is ColumnName.
                    If tabelle.Rows(i).Item(0).ToString.ToLower = col.Name.ToLower Then
                        z = True
                        Exit For
                    End If
                Next
                ' Stops at the first missing column; an empty Spalten list skips the loop and
                ' gives True.
                If z = False Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message + vbNewLine + "Function: [ColumnExists]", ex)
        Finally
            If connection.State = ConnectionState.Open Then connection.Close()
        End Try
    End Function
End Class
