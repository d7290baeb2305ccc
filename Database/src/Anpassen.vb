' Compacts Jet database files and changes their password. CompactDatabase runs the JRO JetEngine
' COM object, and ChangeDBassword sends an ALTER DATABASE PASSWORD statement over OleDb. Both
' build their connection strings through the shared JetConnectionString helper. ChangeDBassword
' also runs both passwords through QuoteJetPassword before putting them into the SQL text.
' Failures are shown with MsgBox and returned as False instead of being thrown.
Imports System.Data.OleDb

Public Class Anpassen
    Public Function CompactDatabase(sInputName As String,
               sOutputName As String, Password As String, Optional ShowErrMessage As Boolean = True) As Boolean
        ' Jet Engine Objekt zum Komprimieren und
        ' Reparieren der Datenbank 
        Dim objJRO As JRO.JetEngine
        ' When input and output are the same file, compaction writes to a sibling with a trailing
        ' tilde and renames it back afterwards; e.g. data.mdb compacts into data.mdb~.
        Dim strTempMDB As String = sOutputName & IIf(sInputName = sOutputName,
                "~", "")

        ' A leftover target from an earlier run is deleted first, because Jet compaction creates a
        ' new file and fails if the destination already exists.
        If System.IO.File.Exists(strTempMDB) Then System.IO.File.Delete(strTempMDB)

        'erstellen einer neuen Engineinstanz 
        objJRO = New JRO.JetEngine
        ' Only the target string carries the engine-type key, which fixes the new file's format.
        ' Only COM errors become False here; any other exception reaches the caller.
        Try
            'Originaldatenbank komprimieren in die temporaere Datenbank
            objJRO.CompactDatabase(JetConnectionString(sInputName, Password, False),
                JetConnectionString(strTempMDB, Password, True))
        Catch COMex As System.Runtime.InteropServices.COMException
            If ShowErrMessage Then MsgBox(COMex.Message & ControlChars.CrLf & COMex.StackTrace)
            Return False
        Finally
            ' Verbindung mit Object entfernen 
            objJRO = Nothing
        End Try
        'Wenn Input und Outputnamen gleich sind, dann 
        'Originaldatenbank loeschen und temporaere zur 
        'Originaldatenbank umbenennen.
        If sInputName = sOutputName Then
            ' Reached only after compaction succeeded, so the original is deleted only once the
            ' compacted copy exists.
            System.IO.File.Delete(sOutputName)
            Rename((strTempMDB), sOutputName)
        End If

        ' alles OK
        Return True
    End Function

    Public Function ChangeDBassword(OldPassword As String, NewPassword As String, Path As String) As Boolean
        '#########################################################
        '#   Datenbank Passwort ändern                           #
        '#   Begin: 16.05.12                                     #
        '#   Letzte Änderung: 16.05.12                           #
        '#   ARGUMENT: Pfad zur Datenbank                        #
        '#             Altes Passwort                            #
        '#             Neues Passwort                            #
        '#                                                       #
        '#########################################################

        'Deklarationen
        Dim Command As OleDbCommand
        Dim oledbConnection As OleDbConnection

        Command = New OleDbCommand

        ' Empty passwords are replaced by two backticks, which QuoteJetPassword returns
        ' unbracketed, so the statement still gets two password operands.
        If OldPassword = "" Then OldPassword = "``"
        If NewPassword = "" Then NewPassword = "``"

        'Eine Datenbankverbindung wird hergestellt
        Dim builder As New OleDbConnectionStringBuilder(JetConnectionString(Path, OldPassword, True))
        builder("Mode") = 12
        oledbConnection = New OleDbConnection(builder.ConnectionString)
        Try
            'Das Command Objekt wird mit Abfrage und Connection gefüllt
            With Command
                .CommandType = Data.CommandType.Text
                ' The new password comes first and the old one second; e.g. old abc and new xyz
                ' give ALTER Database Password [xyz] [abc].
                .CommandText = "ALTER Database Password " & QuoteJetPassword(NewPassword) & " " & QuoteJetPassword(OldPassword)
                .Connection = oledbConnection
                oledbConnection.Open()
                .ExecuteNonQuery()
                Return True
            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        Finally
            If oledbConnection.State = ConnectionState.Open Then
                oledbConnection.Close()
            End If
        End Try
    End Function

    Private Shared Function JetConnectionString(Path As String, Password As String, WithEngineType As Boolean) As String
        Dim builder As New OleDbConnectionStringBuilder
        builder.Provider = "Microsoft.Jet.OLEDB.4.0"
        builder.DataSource = Path
        If WithEngineType Then builder("Jet OLEDB:Engine Type") = 5
        builder("Jet OLEDB:Database Password") = If(Password, "")
        Return builder.ConnectionString
    End Function

    Private Shared Function QuoteJetPassword(Password As String) As String
        ' The brackets delimit the password in the SQL, so a ']' inside it would end the token
        ' early and is rejected. The exception is caught by ChangeDBassword and shown as a
        ' failure.
        If Password = "``" Then Return Password
        If Password.Contains("]") Then
            Throw New ArgumentException("Das Passwort darf das Zeichen ']' nicht enthalten.")
        End If
        Return "[" & Password & "]"
    End Function


End Class
