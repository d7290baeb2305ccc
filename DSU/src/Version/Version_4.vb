' Upgrades a version-3 database to the version-4 layout in a fixed sequence that UpdateDatabase
' drives. First it adds columns: HideMyData to DBUser, isGlobal to Kategorien, and KategorieID to
' laufende_Einnahmen, laufende_Kosten, Vorlagen and every year table. Then it fills KategorieID
' from the matching category text and sets per-user defaults. Every column addition goes through
' SpaltenUpdate, which requires the table to exist and adds the column only when ColumnExists
' reports it missing. Data changes go through DatabaseInformation.UpdateLine as a WHERE string
' plus a column/value list, so the columns must exist before the data steps run.
Imports Contracts

Namespace Version
    ''' <summary>
    ''' Updates from Version 3 (.000X) to Version 4.0.0.0
    ''' </summary>
    ''' <remarks>
    '''<version>4.0.0.1</version>
    '''Changes in Version 4.0.0.1
    ''' -(1): New Databasetable: DBUser
    ''' -(1): New Databasecolumn: In DBUser: HideMyData as Logical Default True
    ''' -(2): New Databasecolumn: In laufende_Einnahmen, laufende_Kosten & Vorlagen the Column KategorieID
    '''</remarks>
    Public Class Version_4

        ''' <summary>
        ''' Updates given database from version 3 to version 4.0.0.0 or higher
        ''' </summary>
        ''' <param name="ConnectionString">Connection to database which have to be updated</param>
        ''' <returns>succesfull/error</returns>
        ''' <remarks></remarks>
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            ' The steps run in order and the first False ends the upgrade. Changes made by earlier
            ' steps are not undone here.
            Try
                ''V4.0.0.1
                If UpdateDBUser(ConnectionString) = False Then Return False
                ''V4.0.0.2
                If UpdateSondertabellen(ConnectionString) = False Then Return False
                ' Year tables need KategorieID before SetKategoriesToStructure writes category IDs
                ' into them.
                If UpdateJahrestabellen(ConnectionString) = False Then Return False


                ''Function
                If SetKategoriesToStructure(ConnectionString) = False Then Return False

                ' Runs last, after UpdateDBUser has ensured the HideMyData column exists.
                If SetUserDefaults(ConnectionString) = False Then Return False

                Return True
            Catch ex As Exception
                ' Adds the function marker to the message and keeps the original exception as
                ' InnerException.
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V4]", ex)
            End Try
        End Function

        ''' <summary>
        ''' Updates DB User Table to required version (4.0.0.1)
        ''' </summary>
        ''' <param name="ConnectionString">Connection to Database which shs to be updated</param>
        ''' <returns>succesfull/error</returns>
        ''' <remarks>
        ''' <version>4.0.0.1</version>
        ''' </remarks>
        Private Function UpdateDBUser(ByVal ConnectionString As String) As Boolean
            Dim DB_Info As New Database.DatabaseInformation
            Try
                Dim NewCol As New List(Of Contracts.Database.ITable.Table.Column)
                With NewCol
                    ' The type text is handed to AddColumn as written, so it must be valid
                    ' column-definition syntax for the target database.
                    .Add(New Contracts.Database.ITable.Table.Column With {.Name = "HideMyData", .Typ = "Logical Default True"})
                End With
                Dim Tabelle As New Contracts.Database.ITable.Table With {.Name = "DBUser", .Spalten = NewCol}
                ' Throws if DBUser is absent, because SpaltenUpdate raises an exception for
                ' missing tables.
                Return SpaltenUpdate(ConnectionString, Tabelle)

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Updates Table Kategorien, laufende_Kosten, laufende_Einnahmen, Vorlagen to required version (4.0.0.1)
        ''' </summary>
        ''' <param name="ConnectionString">Connection to Database which shs to be updated</param>
        ''' <returns>succesfull/error</returns>
        ''' <remarks>
        ''' <version>4.0.0.2</version>
        ''' </remarks>
        Private Function UpdateSondertabellen(ByVal ConnectionString As String) As Boolean
            Try
                Dim NewCol As New List(Of Contracts.Database.ITable.Table.Column)
                With NewCol
                    ' Existing categories get False through the column default;
                    ' SetKategoriesToStructure later sets the value explicitly per category.
                    .Add(New Contracts.Database.ITable.Table.Column With {.Name = "isGlobal", .Typ = "Logical Default False"})
                End With
                Dim Tabelle As New Contracts.Database.ITable.Table With {.Name = "Kategorien", .Spalten = NewCol}
                If SpaltenUpdate(ConnectionString, Tabelle) = False Then Return False

                ' A fresh list is built so Kategorien's column definition is not mixed into the
                ' next three tables.
                NewCol = New List(Of Contracts.Database.ITable.Table.Column)
                With NewCol
                    .Add(New Contracts.Database.ITable.Table.Column With {.Name = "KategorieID", .Typ = "VarChar(10)"})
                End With
                ' The same NewCol list is reused unchanged for all three tables.
                Tabelle = New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen", .Spalten = NewCol}
                If SpaltenUpdate(ConnectionString, Tabelle) = False Then Return False
                Tabelle = New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten", .Spalten = NewCol}
                If SpaltenUpdate(ConnectionString, Tabelle) = False Then Return False
                Tabelle = New Contracts.Database.ITable.Table With {.Name = "Vorlagen", .Spalten = NewCol}
                ' Stops at the first failure. For example, a failing laufende_Kosten leaves
                ' Vorlagen without the column.
                If SpaltenUpdate(ConnectionString, Tabelle) = False Then Return False

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Adds KategorieID as VarChar(10) to every table that GetYearTables returns.
        ''' </summary>
        Private Function UpdateJahrestabellen(ByVal ConnectionString As String) As Boolean
            Try
                Dim NewCol As New List(Of Contracts.Database.ITable.Table.Column)
                With NewCol
                    .Add(New Contracts.Database.ITable.Table.Column With {.Name = "KategorieID", .Typ = "VarChar(10)"})
                End With

                Dim DB_Info As New Database.DatabaseInformation
                ' With no year tables the loop body never runs and the step returns True.
                For Each Tabelle As Contracts.Database.ITable.Table In DB_Info.GetYearTables(ConnectionString)
                    ' Overwrites the column list of each table object that GetYearTables returned,
                    ' so only KategorieID is checked and added.
                    Tabelle.Spalten = NewCol
                    If SpaltenUpdate(ConnectionString, Tabelle) = False Then Return False
                Next

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Updates spaltendefinition for given table
        ''' </summary>
        ''' <param name="ConnectionString">Connection to database which have to be updated</param>
        ''' <param name="Tabelle">Table to be updated</param>
        ''' <returns>succsfull/error</returns>
        ''' <remarks></remarks>
        Private Function SpaltenUpdate(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
            Try
                Dim Ing As Contracts.Database.ITable = New Global.Database.Table
                Dim DBInfo As New Database.DatabaseInformation

                ''Check if table is present in DB
                If DBInfo.TableExists(ConnectionString, Tabelle.Name) = False Then
                    ' A missing table raises an exception instead of returning False, so the whole
                    ' upgrade aborts through UpdateDatabase's catch.
                    Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
                End If
                ''Add Column to table, if it doesn't exist
                If Ing.ColumnExists(ConnectionString, Tabelle) = False Then
                    ' An existing column is skipped, so running the upgrade again does not try to
                    ' add the column twice.
                    If Ing.AddColumn(ConnectionString, Tabelle) = False Then Return False
                End If
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Sets User Defaults for all users
        ''' </summary>
        ''' <param name="ConnectionString">Connection to database which have to be updated</param>
        ''' <returns>Succsessfull/Error</returns>
        ''' <remarks></remarks>
        Private Function SetUserDefaults(ByVal ConnectionString As String) As Boolean
            Try

                Dim DB_Info As New Database.DatabaseInformation

                ' Uses the first DataTable of the DataSet that ReadTable returns and issues one
                ' UpdateLine per user row.
                For Each Row As DataRow In DB_Info.GetTableContent(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "DBUser"}).Tables(0).Rows

                    Dim User As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                    With User
                        ' Sets HideMyData to True for every existing user, replacing whatever
                        ' value the column held.
                        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "HideMyData", .NewValue = True})
                    End With
                    Dim UpdatedValues As New List(Of Contracts.Database.ITable.UpdateValues)
                    With UpdatedValues
                        ' The ID is inserted unquoted. For example, ID 7 yields the condition
                        ' ID=7.
                        .Add(New Contracts.Database.ITable.UpdateValues With {.Where = "ID=" & Row("ID").ToString, .Content = User})
                    End With

                    ' The first failing row stops the loop; rows already updated keep True.
                    If DB_Info.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "DBUser"}, UpdatedValues) = False Then Return False
                Next
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Function to move Kategories from Vorlagen, laufende Kosten and Einnahmen to new Structure
        ''' </summary>
        ''' <param name="ConnectionString">Connection to Database which have to be updated</param>
        ''' <returns>succes/error</returns>
        ''' <remarks></remarks>
        Private Function SetKategoriesToStructure(ByVal ConnectionString As String) As Boolean
            Try
                Dim DBInfo As New Database.DatabaseInformation

                Dim KatTable As Contracts.Database.ITable.Table = New Contracts.Database.ITable.Table With {.Name = "Kategorien"}
                ' Each category row must provide ID, Verwendungszweck and UserID columns.
                Dim Kategorien As DataTable = DBInfo.GetTableContent(ConnectionString, KatTable).Tables(0)
                ' With no categories, no other table is touched.
                If Kategorien.Rows.Count = 0 Then Return True
                For Each Kategory As DataRow In Kategorien.Rows
                    ''Update laufende Einnahmen
                    Dim Values As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                    With Values
                        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "KategorieID", .NewValue = Kategory("ID")})
                    End With
                    Dim Patterns As New List(Of Contracts.Database.ITable.UpdateValues)
                    With Patterns
                        ' Matches rows whose Kategorie text equals the category's Verwendungszweck
                        ' for the same user. For example, Verwendungszweck Miete with UserID 3
                        ' gives Kategorie='Miete' And UserID='3', and O'Neil becomes 'O''Neil'.
                        .Add(New Contracts.Database.ITable.UpdateValues With {.Where = "Kategorie='" & EscapeLiteral(Kategory("Verwendungszweck").ToString) & "' And UserID='" & EscapeLiteral(Kategory("UserID").ToString) & "'", .Content = Values})
                    End With
                    ' The year tables are fetched again for each category and updated before the
                    ' three fixed tables.
                    For Each Table As Contracts.Database.ITable.Table In DBInfo.GetYearTables(ConnectionString)
                        If DBInfo.UpdateLine(ConnectionString, Table, Patterns) = False Then Return False
                    Next
                    ' The same condition and KategorieID value are applied to Vorlagen and the two
                    ' laufende tables below.
                    If DBInfo.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, Patterns) = False Then Return False
                    If DBInfo.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"}, Patterns) = False Then Return False
                    If DBInfo.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"}, Patterns) = False Then Return False

                    Values = New List(Of Contracts.Database.ITable.UpdateValues.Values)
                    With Values
                        ' Every processed category is marked as not global.
                        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "IsGlobal", .NewValue = False})
                    End With
                    Patterns = New List(Of Contracts.Database.ITable.UpdateValues)
                    With Patterns
                        ' The category is addressed by its unquoted ID, as in ID=12.
                        .Add(New Contracts.Database.ITable.UpdateValues With {.Where = "ID=" & Kategory("ID").ToString, .Content = Values})
                    End With

                    ' A failure here stops processing of the remaining categories; earlier
                    ' categories stay fully updated.
                    If DBInfo.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Kategorien"}, Patterns) = False Then Return False
                Next
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Doubles single quotes so the value can be used inside a quoted SQL string literal
        ''' </summary>
        Private Shared Function EscapeLiteral(ByVal Value As String) As String
            ' Doubles each single quote; for example it's becomes it''s.
            Return Value.Replace("'", "''")
        End Function
    End Class
End Namespace
