' Reads facts about Jet databases over OleDb: whether a file needs a password, whether a given
' password opens it, the version stored inside it, and which tables it holds. Each method opens
' its own connection and closes it in a Finally block, so no connection outlives a call. The
' password checks work by trying to open the file and treating success or failure as the answer.
' The three table methods run the same schema query and differ only in their row filter.
' GetSpecialTables and GetYearTables split the user tables by whether the table name is numeric.
Imports System.Data.OleDb

Public Class Informationen

    ''' <summary>
    ''' Unlike the helpers in the other classes, a Nothing password leaves the password key out
    ''' entirely instead of setting it empty. hasDatabasePassword uses this to open a file with no
    ''' password at all.
    ''' </summary>
    Private Shared Function JetConnectionString(Path As String, Password As String) As String
        Dim builder As New OleDbConnectionStringBuilder
        builder.Provider = "Microsoft.Jet.OLEDB.4.0"
        builder("Jet OLEDB:Engine Type") = 5
        builder.DataSource = Path
        If Password IsNot Nothing Then builder("Jet OLEDB:Database Password") = Password
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Any exception during Open counts as a password being required; e.g. a missing file also
    ''' yields True.
    ''' </summary>
    Public Function hasDatabasePassword(Path As String) As Boolean
        Dim DatabaseConn As New System.Data.OleDb.OleDbConnection(JetConnectionString(Path, Nothing))
        Try
            DatabaseConn.Open()
            Return False
        Catch ex As Exception
            Return True
        Finally
            If DatabaseConn.State = ConnectionState.Open Then DatabaseConn.Close()
        End Try
    End Function

    Public Function CheckDBPasswort(Password As String, Path As String) As Boolean
        '#########################################################
        '#   Datenbank Passwort prüfen                           #
        '#   Begin: 16.05.12                                     #
        '#   Letzte Änderung: 19.05.2012                         #
        '#   ARGUMENT: Datenbankpfad                             #
        '#             Passwort zum prüfen                       #
        '#                                                       #
        '#########################################################

        'Benötigte Objekte initialisieren
        Dim DatabaseConn As New System.Data.OleDb.OleDbConnection(JetConnectionString(Path, If(Password, "")))

        'Datenbankverbindung herstellen

        Try
            DatabaseConn.Open()
            ' Whether the open succeeds is the whole check; any exception, whatever its cause,
            ' yields False.
            Return True
        Catch DBex As Exception
            Return False
        Finally
            If DatabaseConn.State = ConnectionState.Open Then DatabaseConn.Close()
        End Try

    End Function

    Public Function GetDBVersion(Password As String, Path As String) As Contracts.Publictypes.DatabaseInfo
        '#########################################################
        '#   Datenbank Version ermitteln                         #
        '#   Begin: 16.05.12                                     #
        '#   Letzte Änderung: 19.05.2012                         #
        '#   ARGUMENT: Datenbankpfad                             #
        '#             Passwort der DB                           #
        '#                                                       #
        '#########################################################
        Dim Revision As Integer
        Dim build As Integer
        Dim Major As Integer
        Dim minor As Integer

        'Deklarationen
        Dim Command As OleDb.OleDbCommand
        Dim reader As OleDb.OleDbDataReader
        Dim oledbConnection As OleDb.OleDbConnection

        Dim DBVersion As Contracts.Publictypes.DatabaseInfo

        Dim strSplit() As String

        'Eine Datenbankverbindung wird hergestellt
        oledbConnection = New OleDbConnection(JetConnectionString(Path, If(Password, "")))

        Command = New OleDb.OleDbCommand
        ' Created before the Try so that a DatabaseInfo is returned even when reading fails. Its
        ' Version then stays unset or keeps the value from the last row that was fully parsed.
        DBVersion = New Contracts.Publictypes.DatabaseInfo

        Try

            'Verbindung zur Datenbank aufbauen
            oledbConnection.Open()

            'Das Command Objekt wird mit Abfrage und Connection gefüllt
            With Command
                .CommandType = CommandType.Text
                ' The version is stored as a dotted string in the Wert column of the DBInfos row
                ' whose Bezeichnung is Version.
                .CommandText = "Select * FROM DBInfos Where Bezeichnung = 'Version'"
                .Connection = oledbConnection

                'Die Daten den Variablen zuweisen
                reader = Command.ExecuteReader

                While reader.Read()
                    strSplit = (reader.Item("Wert").ToString.Split("."))
                    ' Parts beyond the fourth are ignored, and missing parts keep their previous
                    ' value, zero at first; e.g. Wert 2.1.3 gives New Version(2, 1, 3, 0). A
                    ' non-numeric part makes CType throw, which ends reading and is shown in the
                    ' Catch below.
                    For i As Byte = 0 To strSplit.Length - 1
                        Select Case i
                            Case 0
                                Major = CType(strSplit(0), Integer)
                            Case 1
                                minor = CType(strSplit(1), Integer)
                            Case 2
                                Revision = CType(strSplit(2), Integer)
                            Case 3
                                build = CType(strSplit(3), Integer)
                        End Select
                    Next
                    ' If several rows match, each one overwrites Version, so the last row read
                    ' wins.
                    DBVersion.Version = New Version(Major, minor, Revision, build)
                End While

                reader.Close()
            End With


        Catch ex As Exception
            ' Errors are only shown, not rethrown, so the caller can tell a failed read from a
            ' successful one only by the Version field.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            If oledbConnection.State = ConnectionState.Open Then
                oledbConnection.Close()
            End If
        End Try
        Return DBVersion
    End Function

    Public Function GetAllTables(ConnectionString As String, Optional SkipSystemTables As Boolean = True) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table)
        Dim DatabaseConn As New OleDbConnection(ConnectionString)
        Try
            DatabaseConn.Open()
            Dim dtTable As DataTable = DatabaseConn.GetSchema("Tables")
            Dim lstTables As New List(Of Contracts.Database.ITable.Table)
            For Each row As DataRow In dtTable.Rows
                ' GetSchema returns every schema object, and TABLE_TYPE TABLE marks user tables.
                ' With SkipSystemTables False, every row is listed whatever its type.
                If Not SkipSystemTables OrElse CStr(row("TABLE_TYPE")) = "TABLE" Then
                    lstTables.Add(New Contracts.Database.ITable.Table With {.Name = CStr(row("TABLE_NAME"))})
                End If
            Next
            Return lstTables
        Catch ex As Exception
            ' Appends the function name to the message. The original is kept as the inner
            ' exception.
            Throw New Exception(ex.Message & vbNewLine & "Function: [GetAllTables]", ex)
        Finally
            If DatabaseConn.State = ConnectionState.Open Then
                DatabaseConn.Close()
            End If
        End Try
    End Function
    Public Function GetSpecialTables(ConnectionString As String) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table)
        Dim DatabaseConn As New OleDbConnection(ConnectionString)
        Try
            DatabaseConn.Open()
            Dim dtTable As DataTable = DatabaseConn.GetSchema("Tables")
            Dim lstTables As New List(Of Contracts.Database.ITable.Table)
            For Each row As DataRow In dtTable.Rows
                ' Keeps the user tables whose names are not numeric; e.g. Kunden stays here, while
                ' a table named 42 goes to GetYearTables.
                If CStr(row("TABLE_TYPE")) = "TABLE" AndAlso Not IsNumeric(row("TABLE_NAME")) Then
                    lstTables.Add(New Contracts.Database.ITable.Table With {.Name = CStr(row("TABLE_NAME"))})
                End If
            Next
            Return lstTables
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [GetSpecialTables]", ex)
        Finally
            If DatabaseConn.State = ConnectionState.Open Then
                DatabaseConn.Close()
            End If
        End Try
    End Function

    Public Function GetYearTables(ConnectionString As String) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table)
        Dim DatabaseConn As New OleDbConnection(ConnectionString)
        Try
            DatabaseConn.Open()
            Dim dtTable As DataTable = DatabaseConn.GetSchema("Tables")
            Dim lstTables As New List(Of Contracts.Database.ITable.Table)
            For Each row As DataRow In dtTable.Rows
                ' The complement of GetSpecialTables among user tables: only names that IsNumeric
                ' accepts, such as 42, are listed.
                If CStr(row("TABLE_TYPE")) = "TABLE" AndAlso IsNumeric(row("TABLE_NAME")) Then
                    lstTables.Add(New Contracts.Database.ITable.Table With {.Name = CStr(row("TABLE_NAME"))})
                End If
            Next
            Return lstTables
        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "Function: [GetYearTables]", ex)
        Finally
            If DatabaseConn.State = ConnectionState.Open Then
                DatabaseConn.Close()
            End If
        End Try
    End Function

End Class
