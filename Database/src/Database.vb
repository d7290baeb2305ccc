' Exposes the IDatabase contract and creates new Jet databases. Database holds no state: each
' member makes a fresh Anpassen, Informationen or Anlegen object, passes the call on unchanged and
' rethrows any exception. Error handling and user messages therefore depend on the helper that
' does the work. Anlegen builds the file through an ADOX catalog. It then reopens the file over
' OleDb to confirm that it opens with the given password.
Imports System.Data.OleDb

Public Class Database
    Implements Contracts.Database.IDatabase
    ''' <summary>
    ''' ChangeDBassword already shows its errors and turns them into False, so this handler sees
    ''' only exceptions raised outside that method's Try.
    ''' </summary>
    Public Function ChangeDBPasswort(OldPassword As String, NewPassword As String, Path As String) As Boolean Implements Contracts.Database.IDatabase.ChangeDBPasswort
        Try
            Dim Anpassen As New Anpassen
            Return Anpassen.ChangeDBassword(OldPassword, NewPassword, Path)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CheckDBPasswort(Password As String, Path As String) As Boolean Implements Contracts.Database.IDatabase.CheckDBPasswort
        Try
            Dim Informationen As New Informationen
            Return Informationen.CheckDBPasswort(Password, Path)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Only COM errors during compaction become False; failures while deleting or renaming files
    ''' reach the caller through this rethrow.
    ''' </summary>
    Public Function CompactDatabase(sInputName As String, sOutputName As String, Password As String, Optional ShowErrMessage As Boolean = True) As Boolean Implements Contracts.Database.IDatabase.CompactDatabase
        Try
            Dim Anpassen As New Anpassen
            Return Anpassen.CompactDatabase(sInputName, sOutputName, Password, ShowErrMessage)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function CreateDatabase(Path As String, Optional Password As String = "") As Boolean Implements Contracts.Database.IDatabase.CreateDatabase
        Try
            Dim Anlegen As New Anlegen
            Return Anlegen.CreateDatabase(Path, Password)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The called probe opens the file without a password and answers True whenever that open
    ''' fails.
    ''' </summary>
    Public Function hasDatabasePassword(Path As String) As Boolean Implements Contracts.Database.IDatabase.hasDatabasePassword
        Try
            Dim Informationen As New Informationen
            Return Informationen.hasDatabasePassword(Path)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' GetDBVersion shows its own errors and still returns a DatabaseInfo, whose Version may be
    ''' unset.
    ''' </summary>
    Public Function GetDBInfos(Password As String, Path As String) As Contracts.Publictypes.DatabaseInfo Implements Contracts.Database.IDatabase.GetDBInfos
        Try
            Dim Informationen As New Informationen
            Return Informationen.GetDBVersion(Password, Path)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The string is passed through unchanged, so callers must supply a full OleDb connection
    ''' string, not a file path.
    ''' </summary>
    Public Function GetAllTables(ConnectionString As String, Optional SkipSystemTables As Boolean = True) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table) Implements Contracts.Database.IDatabase.GetAllTables
        Try
            Dim Informationen As New Informationen
            Return Informationen.GetAllTables(ConnectionString, SkipSystemTables)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function GetSpecialTables(ConnectionString As String) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table) Implements Contracts.Database.IDatabase.GetSpecialTables
        Try
            Dim Informationen As New Informationen
            Return Informationen.GetSpecialTables(ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function GetYearTables(ConnectionString As String) As System.Collections.Generic.List(Of Contracts.Database.ITable.Table) Implements Contracts.Database.IDatabase.GetYearTables
        Try
            Dim Informationen As New Informationen
            Return Informationen.GetYearTables(ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class

Public Class Anlegen
    ''' <summary>
    ''' Returns True or throws; it never returns False.
    ''' </summary>
    Public Function CreateDatabase(Path As String, Password As String) As Boolean
        Dim AdoConnection As New OleDbConnection

        Try
            Dim cat As New ADOX.Catalog
            With cat
                ' Create makes the file and leaves the catalog holding an open ADO connection to
                ' it.
                .Create(JetConnectionString(Path, Password))
                Dim catConnection As Object = .ActiveConnection
                ' The ADO connection is closed late-bound through CallByName and its COM wrapper
                ' is released at once. After that the catalog no longer holds the new file open
                ' when it is reopened below.
                CallByName(catConnection, "Close", CallType.Method)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(catConnection)
            End With
            cat = Nothing

            ' Opening the new file with the same connection string proves that it exists and
            ' accepts the password; the Finally block closes it again.
            AdoConnection = New OleDbConnection(JetConnectionString(Path, Password))
            AdoConnection.Open()

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            If AdoConnection.State = ConnectionState.Open Then
                AdoConnection.Close()
            End If
        End Try
    End Function

    Private Shared Function JetConnectionString(Path As String, Password As String) As String
        Dim builder As New OleDbConnectionStringBuilder
        builder.Provider = "Microsoft.Jet.OLEDB.4.0"
        builder.DataSource = Path
        builder("Jet OLEDB:Engine Type") = 5
        ' A Nothing password is stored as an empty password property.
        builder("Jet OLEDB:Database Password") = If(Password, "")
        Return builder.ConnectionString
    End Function
End Class
