''' <summary>
''' Hauptklasse des Datenbank-Updaters
''' </summary>
''' <remarks></remarks>
Public Class Updater
    Implements Contracts.Database.IDatabaseUpdater

    ''See interface IDatabaseUpdater for documentation
    Public Function CheckDatabase(ByVal RequiredVersion As System.Version, ByVal Path As String, ByVal Password As String, ByVal ConnectionString As String) As Boolean Implements Contracts.Database.IDatabaseUpdater.CheckDatabase
        Dim DBInfo As New Database.DatabaseInformation
        Try
            Dim DBVersion As Contracts.Publictypes.DatabaseInfo = DBInfo.GetDatabaseVersion(Password, Path)
            ' A missing DatabaseInfo is treated as an error, not as a False result.
            If IsNothing(DBVersion) Then
                Throw New Exception("Datenbankinformationen konnten nicht geholt werden! Function[CheckDatabase]")
            End If
            If DBVersion.Version < New System.Version(3, 0, 0, 1) Then
                Throw New System.Exception("Database too old! No update possible!")
            End If

            If DBVersion.Version < New System.Version(4, 0, 0, 0) Then
                Dim update As New Version.Version_4
                If Not update.UpdateDatabase(ConnectionString) Then
                    Return False
                End If
            End If
            ''Set LastUpdater Version...
            DBInfo.SetVersion(ConnectionString, "DBInfos", New System.Version(4, 0, 0, 0).ToString)
            ' Returning True also means the version row was written; a False from Version_4
            ' returns before that write.
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
