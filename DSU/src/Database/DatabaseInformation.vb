Imports System.Text.Encoding

Namespace Database
    ''' <summary>
    ''' Wrapper class for database database related functions
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DatabaseInformation

        ''' <summary>
        ''' Gets database version for given database
        ''' </summary>
        ''' <param name="Password">Database password</param>
        ''' <param name="Path">database path</param>
        ''' <returns>DatabaseInfo object</returns>
        ''' <remarks></remarks>
        Public Function GetDatabaseVersion(ByVal Password As String, ByVal Path As String) As Contracts.Publictypes.DatabaseInfo
            ' Each call builds a new Database provider, so no state carries over between calls.
            Dim DB As Contracts.Database.IDatabase = New Global.Database.Database
            Return DB.GetDBInfos(Password, Path)
        End Function

        ''' <summary>
        ''' Checks if given table name exists
        ''' </summary>
        ''' <param name="ConnectionString">connection to the database which have to be checked for the table</param>
        ''' <param name="Table">table name</param>
        ''' <returns>string representing version</returns>
        ''' <remarks></remarks>
        Public Function TableExists(ByVal ConnectionString As String, ByVal Table As String) As Boolean
            Dim Table_Prov As Contracts.Database.ITable = New Global.Database.Table
            ' Only the name is filled in on the table definition, which is all the existence check
            ' needs.
            Return Table_Prov.TableExists(ConnectionString, New Contracts.Database.ITable.Table With {.Name = Table})
        End Function

        ''' <summary>
        ''' Adds table with given fields
        ''' </summary>
        ''' <param name="ConnectionString">connection to database which have to be updated</param>
        ''' <param name="Table">table definition which have to be added</param>
        ''' <returns>bool</returns>
        ''' <remarks></remarks>
        Public Function CreateTable(ByVal ConnectionString As String, ByVal Table As Contracts.Database.ITable.Table) As Boolean
            Dim Table_Prov As Contracts.Database.ITable = New Global.Database.Table
            Return Table_Prov.CreateTable(ConnectionString, Table)
        End Function

        ''' <summary>
        ''' Sets version for given database
        ''' </summary>
        ''' <param name="ConnectionString">connection to the database which version have to be setted</param>
        ''' <param name="Table">table containing version</param>
        ''' <param name="Value">version string</param>
        ''' <returns>bool</returns>
        ''' <remarks></remarks>
        Public Function SetVersion(ByVal ConnectionString As String, ByVal Table As String, ByVal Value As String) As Boolean
            Dim ValueList As New List(Of Contracts.Database.ITable.UpdateValues.Values)
            With ValueList
                ''Update to version to actual version

                .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Wert", .NewValue = Value})
            End With

            Dim Values As New List(Of Contracts.Database.ITable.UpdateValues)
            With Values
                ' The Where text goes to the provider as written, so the match depends on the
                ' literal 'Version' in Bezeichnung.
                .Add(New Contracts.Database.ITable.UpdateValues With {.Where = "Bezeichnung='Version'", .Content = ValueList})
            End With
            Dim Table_Prov As Contracts.Database.ITable = New Global.Database.Table
            ' A new provider is used here, so nothing from the lookups above is reused.
            Return Table_Prov.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = Table}, Values)
        End Function

        ''' <summary>
        ''' Get all year tables from given connectionstring
        ''' </summary>
        ''' <param name="ConnectionString">Connection to database which year tables have to be read</param>
        ''' <returns>list of tables</returns>
        ''' <remarks></remarks>
        Public Function GetYearTables(ByVal ConnectionString As String) As List(Of Contracts.Database.ITable.Table)
            Dim DB As Contracts.Database.IDatabase = New Global.Database.Database
            ' Which tables count as year tables is decided by the Database provider, not here.
            Return DB.GetYearTables(ConnectionString)
        End Function

        ''' <summary>
        ''' Get content of given table for a given connectionString
        ''' </summary>
        ''' <param name="ConnectionString">connection to database which table have to be read</param>
        ''' <param name="Tabelle">table which have to be read</param>
        ''' <returns>dataset containing the content</returns>
        ''' <remarks></remarks>
        Public Function GetTableContent(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As System.Data.DataSet
            Dim Table_Prov As Contracts.Database.ITable = New Global.Database.Table
            ' Callers read Tables(0) of the returned DataSet, so the provider must return the
            ' table content as its first table.
            Return Table_Prov.ReadTable(ConnectionString, Tabelle)
        End Function


        ''' <summary>
        ''' Function to update entries in the table
        ''' </summary>
        ''' <param name="ConnectionString">connection to database which table should be edited</param>
        ''' <param name="Tabelle">table name</param>
        ''' <param name="Values">List of updatingInformations</param>
        ''' <returns>bool</returns>
        ''' <remarks></remarks>
        Public Function UpdateLine(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table, ByVal Values As List(Of Contracts.Database.ITable.UpdateValues)) As Boolean
            Dim Table_Prov As Contracts.Database.ITable = New Global.Database.Table
            ' This only passes through to the provider. Each UpdateValues entry carries its own
            ' Where and column values.
            Return Table_Prov.UpdateLine(ConnectionString, Tabelle, Values)
        End Function
    End Class
End Namespace
