Imports System.Data.OleDb
Imports Contracts.Database

Public Class TabelleAnlegen

    ''' <summary>
    ''' Builds and runs a CREATE TABLE statement from Table.Name and each column's name and type
    ''' text, then hands any DefaultContent rows to TabelleBearbeiten.InsertLine, which opens its
    ''' own connection. Returns True on success; any failure is rethrown with the function name
    ''' appended.
    ''' </summary>
    Public Function CreateTable(ByVal ConnectionString As String, ByVal Table As ITable.Table) As Boolean
        Dim Connection As New OleDbConnection(ConnectionString)
        Try

            Dim Command As New OleDbCommand()

            Dim CreateString = "CREATE TABLE " & Table.Name & "("
            Dim Values As New List(Of String)
            ' This check runs before the connection is opened, so an empty column list never
            ' touches the database.
            If Table.Spalten.Count <= 0 Then Throw New Exception("No Columns set!")
            For Each Spalte In Table.Spalten
                Values.Add(Spalte.Name & " " & Spalte.Typ)
            Next
            If Table.CreatePrimaryKey = True Then
                ' The autonumber key column comes first and carries its own trailing comma, so
                ' with key ID and columns A TEXT and B INTEGER the text becomes "CREATE TABLE T(ID
                ' COUNTER NOT NULL CONSTRAINT PK_ID_no PRIMARY KEY,A TEXT,B INTEGER)".
                CreateString &= Table.PrimaryKey & " COUNTER NOT NULL CONSTRAINT PK_ID_no PRIMARY KEY,"
            End If
            For Each Value In Values
                If Values.IndexOf(Value) = 0 Then
                    CreateString &= Value
                Else
                    CreateString &= "," & Value
                End If
            Next
            CreateString &= ")"

            With Command
                Connection.Open()
                .CommandType = CommandType.Text
                .Connection = Connection
                .CommandText = CreateString
            End With
            Command.ExecuteNonQuery()

            ' Collects the default rows into a DataTable whose columns are created the first time
            ' a name appears and reused afterwards; each column's .NET type comes from
            ' Converter.FromStringToSystemType applied to the value's Typ text.
            Dim Values_Table As New DataTable
            For Each DefaultLine In Table.DefaultContent
                Dim Row As DataRow = Values_Table.NewRow
                For Each SingleValue In DefaultLine.Contents
                    Dim Collumn As New DataColumn()
                    Collumn.ColumnName = SingleValue.ColumnName
                    Collumn.DataType = Converter.FromStringToSystemType(SingleValue.Typ)
                    If Values_Table.Columns.Contains(Collumn.ColumnName) = False Then
                        Values_Table.Columns.Add(Collumn)
                    Else
                        Collumn = Values_Table.Columns(Collumn.ColumnName)
                    End If
                    Row(Collumn) = SingleValue.Value
                Next
                Values_Table.Rows.Add(Row)
            Next
            If Values_Table.Columns.Count > 0 And Values_Table.Rows.Count > 0 Then
                Dim TabelleBearbeiten As New TabelleBearbeiten()
                TabelleBearbeiten.InsertLine(ConnectionString, Table, Values_Table)
            End If


            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [CreateTable]", ex)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try
    End Function

End Class
