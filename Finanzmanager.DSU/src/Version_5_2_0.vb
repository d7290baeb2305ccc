Namespace Finanzmanager.DSU.Version
    ''' <summary>
    ''' Upgrade step for database version 5.2.0. Year tables are merged into Buchungen before the
    ''' recurring records are moved. Every old table is dropped only after its rows were copied,
    ''' because a False return from a merge ends the update before the drop.
    ''' </summary>
    Public Class Version_5_2_0
#Region "Global Structures"

#End Region

#Region "Global Definitions"

#End Region

#Region "Global Enumerations"
#End Region

#Region "Interface Implementations"

#End Region

#Region "Constructor"

#End Region

        ''' <summary>
        ''' Update database to version 5.2.0
        ''' </summary>
        ''' <param name="ConnectionString">the connetion string for the zdatabase</param>
        ''' <returns>true if update was succesful</returns>
        ''' <remarks></remarks>
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            'variables
            Dim DBI As Database.DatabaseInformation

            Try
                'show user
                log.logger.write("", log.logger.logType.normal)
                log.logger.write("Beginne Update der Datenbank auf Version '5.2.0.0' ...", log.logger.logType.notice)

                'give user information
                log.logger.write("- Starte Update der Jahrestabellen -", log.logger.logType.normal)
                log.logger.write("-- Sind überhaupt Jahrestabellen vorhanden?", log.logger.logType.normal)

                'do we still have year tables?
                DBI = New Database.DatabaseInformation
                Dim YearTables As List(Of Contracts.Database.ITable.Table)
                YearTables = DBI.GetYearTables(ConnectionString)
                ' Without year tables the merge and drop are skipped, but the recurring records
                ' and templates are still updated.
                If YearTables.Count > 0 Then
                    'give user information
                    log.logger.write("-- Es sind insgesamt " & YearTables.Count & " Tabelle(n) vorhanden.", log.logger.logType.normal)

                    'merge all existing entries into one table
                    If Not MergeYearTables(ConnectionString, YearTables) Then Return False

                    'remove all old tables from database
                    If Not RemoveOldTables(ConnectionString, YearTables) Then Return False
                Else
                    'give user information
                    log.logger.write("-- Es sind keine Jahrestabellen vorhanden, also muss auch nichts aktualisiert werden.", log.logger.logType.normal)
                End If

                'give user information
                log.logger.write("- Ende Update der Jahrestabellen -", log.logger.logType.normal)
                log.logger.write("- Starte Update der laufenden Datensätze -", log.logger.logType.normal)

                'merge all values from laufende_Kosten and laufende_Einnahmen into laufendes and buchungen
                If Not MergeRegularTables(ConnectionString) Then Return False

                'remove old tables
                Dim OldTables As New List(Of Contracts.Database.ITable.Table)
                OldTables.Add(New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"})
                OldTables.Add(New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"})
                ' This is reached only when MergeRegularTables returned True. Otherwise
                ' laufende_Einnahmen and laufende_Kosten keep their rows.
                If Not RemoveOldTables(ConnectionString, OldTables) Then Return False

                'give user information
                log.logger.write("- Ende Update der laufenden Datensätze -", log.logger.logType.normal)
                log.logger.write("- Starte Update der Tabelle 'Vorlagen' -", log.logger.logType.normal)

                'update template table
                If Not UpdateTemplateTable(ConnectionString) Then Return False

                'give user information
                log.logger.write("- Ende Update der Tabelle 'Vorlagen' -", log.logger.logType.normal)

                Return True
            Catch ex As Exception
                log.logger.write(ex.Message, log.logger.logType.Error)
                ' The message is logged and then rethrown with the function name appended. Finally
                ' writes the end marker on success, on a False return and on an exception.
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.2.0]", ex)
            Finally
                log.logger.write("Ende Updateblock Version '5.2.0.0'", log.logger.logType.notice)
            End Try
        End Function

#Region "private Functions"
        ''' <summary>
        ''' merge all year tables into one new table
        ''' </summary>
        ''' <param name="ConnectionString">the connection string for the database</param>
        ''' <param name="YearTables">a list of year tables</param>
        ''' <returns>true if merge was succesful</returns>
        ''' <remarks></remarks>
        Private Function MergeYearTables(ByVal ConnectionString As String, ByVal YearTables As List(Of Contracts.Database.ITable.Table)) As Boolean
            'variables
            Dim DBI As Database.DatabaseInformation
            Dim DT As Contracts.Database.ITable
            Dim NewTable As Contracts.Database.ITable.Table
            Dim DS As DataSet
            Dim SQL As String
            Dim DB As DataTable

            Try
                'create a new instance of database information
                DBI = New Database.DatabaseInformation
                DT = New Finanzmanager.Database.Table
                ' Buchungen must already exist. This step only fills it and does not create it.
                NewTable = New Contracts.Database.ITable.Table With {.Name = "Buchungen"}

                'give user information
                log.logger.write("+++ Bestehende Buchungen werden jetzt in die neue Struktur übernommen. +++", log.logger.logType.normal)

                'is the table Buchungen really there?
                If Not DBI.TableExists(ConnectionString, NewTable.Name) Then Throw New Exception("Achtung!! Die neue Tabelle 'Buchungen' existiert nicht. Update wird abgebrochen!")

                'iterate all year tables
                For Each YearTable In YearTables
                    'build sql string 
                    SQL = "Select * From " & YearTable.Name

                    'give user information
                    log.logger.write("---- Werte aus der Tabelle " & YearTable.Name & " auslesen", log.logger.logType.normal)

                    'select all values from the year table
                    DS = DT.ReadTable(ConnectionString, SQL)
                    ' A table whose read returns Nothing copies nothing and raises no error. It is
                    ' still in the list dropped by the caller.
                    If Not IsNothing(DS) Then
                        ' Removing ID means the year table's own IDs are not carried into
                        ' Buchungen. DataColumnCollection.Remove throws if a year table has no ID
                        ' column.
                        DB = DS.Tables(0)

                        'give user information
                        log.logger.write("----- Feld 'ID' entfernen", log.logger.logType.normal)

                        'remove users ID
                        DB.Columns.Remove("ID")

                        'give user information
                        log.logger.write("----- Inhalt in die neue Tabelle 'Buchungen' übernehmen ...", log.logger.logType.normal)

                        ' An empty year table is skipped without error.
                        If DB.Rows.Count <= 0 Then
                            log.logger.write("----- Tabelle wird übersprungen, da sie keinen Inhalt hat.", log.logger.logType.normal)
                        Else
                            'insert all lines into buchungen
                            If Not DT.InsertLine(ConnectionString, NewTable, DB) Then
                                log.logger.write("---- die Buchungen für die Tabelle '" & YearTable.Name & "' konnten nicht übernommen werden! Return Code aus Function war False.", log.logger.logType.Error)
                                ' The first failing table ends the merge. Rows from earlier tables
                                ' stay in Buchungen, and no year table is dropped.
                                Return False
                            End If
                        End If
                    End If

                    'give user information
                    log.logger.write("---- Tabelle " & YearTable.Name & " fertig.", log.logger.logType.normal)
                Next

                'give user information
                log.logger.write("+++ Bestehende Buchungen wurden erfolgreich übernommen. +++", log.logger.logType.normal)

                Return True
            Catch ex As Exception
                ' A plain Throw keeps the stack trace. UpdateDatabase logs the error and wraps it.
                Throw
            End Try
        End Function

        Private Function MergeRegularTables(ByVal ConnectionString As String) As Boolean
            'variables
            Dim DBI As Database.DatabaseInformation
            Dim DT As Contracts.Database.ITable
            Dim OldTable As Contracts.Database.ITable.Table
            Dim NewTable As Contracts.Database.ITable.Table
            Dim Tables As List(Of Contracts.Database.ITable.Table)
            Dim DS As DataSet
            Dim SQL As String
            Dim DB As DataTable
            Dim Data As DataTable
            Dim dr As DataRow
            Dim nr As DataRow
            Dim Type As System.Type
            Dim IDLaufendes As Integer
            Dim Val As List(Of Contracts.Database.ITable.UpdateValues.Values)
            Dim res As List(Of Contracts.Database.ITable.UpdateValues)
            Dim Where As String
            Dim column As DataColumn
            Dim Columns As List(Of Contracts.Database.ITable.Table.Column)

            Try
                'create a new instance of database information
                DBI = New Database.DatabaseInformation
                DT = New Finanzmanager.Database.Table
                ' Laufendes is the target for the recurring records. Buchungen is only updated so
                ' its links point to the new IDs.
                OldTable = New Contracts.Database.ITable.Table With {.Name = "Laufendes"}
                NewTable = New Contracts.Database.ITable.Table With {.Name = "Buchungen"}

                'give user information
                log.logger.write("+++ Bestehende laufende Buchungen werden jetzt in die neue Struktur übernommen. +++", log.logger.logType.normal)
                ' The helper column is removed only after both source tables were processed. An
                ' early False return leaves it in Buchungen.
                log.logger.write("---- Füge der Tabelle 'Buchungen' eine Hilfsspalte hinzu", log.logger.logType.normal)

                'build list of columns
                Columns = New List(Of Contracts.Database.ITable.Table.Column)
                ' Buchungen gets a helper column Updated, VarChar(1) with default 0, that marks
                ' bookings already relinked. Bookings still hold the old IDs of laufende_Kosten
                ' and laufende_Einnahmen, and the new Laufendes IDs come from the same number
                ' range. Example: Kosten row 3 becomes Laufendes 7, and its bookings are set to
                ' IDLaufendes 7 and Updated 1. When Kosten row 7 is handled later, the flag keeps
                ' those bookings from being moved again.
                Columns.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Updated", .Typ = "VarChar(1) Default 0"})

                'in order to fill the table buchungen with the correct IDLaufende we nead a hilfsspalte with updated yes or no
                NewTable.Spalten = Columns
                ' AddColumn does nothing if the column already exists.
                If Not AddColumn(ConnectionString, NewTable) Then Throw New Exception("Achtung!! Die Hilfspalte konnte nicht erzeugt werden. Update wird abgebrochen!")

                'build a list of old tables
                Tables = New List(Of Contracts.Database.ITable.Table)
                Tables.Add(New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"})
                Tables.Add(New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"})

                'is the table Laufendes really there?
                If Not DBI.TableExists(ConnectionString, OldTable.Name) Then Throw New Exception("Achtung!! Die neue Tabelle 'Laufendes' existiert nicht. Update wird abgebrochen!")

                'iterate all old tables
                For Each YearTable In Tables
                    'build sql string 
                    SQL = "Select * From " & YearTable.Name

                    'give user information
                    log.logger.write("---- Werte aus der Tabelle " & YearTable.Name & " auslesen", log.logger.logType.normal)

                    'select all values from the old table
                    DS = DT.ReadTable(ConnectionString, SQL)
                    ' When the read returns Nothing, nothing is moved for this table. It is still
                    ' dropped at the end of UpdateDatabase.
                    If Not IsNothing(DS) Then
                        DB = DS.Tables(0)

                        'give user information
                        log.logger.write("----- " & DB.Rows.Count.ToString & " Zeilen in der Tabelle '" & YearTable.Name & "' gefunden", log.logger.logType.normal)
                        log.logger.write("------ Schreibe Zeilen in die neue Struktur und aktualisiere bestehende Buchungen", log.logger.logType.normal)

                        'create the values for insert or update
                        Data = New DataTable
                        ' Data holds at most one row at a time and is cleared at the end of each
                        ' pass. Each InsertLine therefore sends exactly one row, and the ID read
                        ' afterwards belongs to that row.
                        Data.Columns.Add("Art", GetType(String))
                        For Each dr In DB.Rows
                            'create a new row
                            nr = Data.NewRow

                            'due to the fact that no key should be updated, we have to loop manually
                            IDLaufendes = 0
                            For Each column In DB.Columns
                                'check if we want to update this column
                                If column.ColumnName = "ID" Then
                                    ' The old ID is not copied into Laufendes. It is used only to
                                    ' find the bookings to relink, through dr("ID").
                                    Continue For
                                End If

                                ' Each target column takes its type from the source column.
                                If Not Data.Columns.Contains(column.ColumnName) Then Data.Columns.Add(column.ColumnName, column.DataType)

                                'grab type of this value
                                Type = dr(column.ColumnName).GetType

                                'select the type
                                If Type = GetType(Decimal) Then
                                    nr(column.ColumnName) = CDec(dr(column.ColumnName))
                                ElseIf Type = GetType(Boolean) Then
                                    nr(column.ColumnName) = CBool(dr(column.ColumnName))
                                ElseIf Type = GetType(Date) Then
                                    nr(column.ColumnName) = CDate(dr(column.ColumnName))
                                ElseIf Type = GetType(DBNull) Then
                                    ' Null values are written as empty strings in text columns and stay null otherwise.
                                    If column.DataType = GetType(String) Then nr(column.ColumnName) = String.Empty
                                Else
                                    nr(column.ColumnName) = CStr(dr(column.ColumnName))
                                End If
                            Next

                            'set Art
                            nr("Art") = If(YearTable.Name = "laufende_Kosten", "Ausgabe", "Einnahmen")

                            'copy values to our datatable
                            Data.Rows.Add(nr)

                            'insert this values into the database
                            If Not DT.InsertLine(ConnectionString, OldTable, Data, IDLaufendes) Then
                                ' The merge stops whenever InsertLine returns False.
                                If Not IsNothing(dr("ID")) Then
                                    log.logger.write("---- die Buchungen ('" & CStr(dr("ID")) & "') für die Tabelle '" & YearTable.Name & "' konnten nicht übernommen werden! Return Code aus Function war False.", log.logger.logType.Error)
                                Else
                                    log.logger.write("---- die Buchungen für die Tabelle '" & YearTable.Name & "' konnten nicht übernommen werden! Return Code aus Function war False.", log.logger.logType.Error)
                                End If
                                Return False
                            End If

                            'lets update the buchungen
                            Val = New List(Of Contracts.Database.ITable.UpdateValues.Values)
                            res = New List(Of Contracts.Database.ITable.UpdateValues)
                            ' Null counts as not yet updated, so rows that existed before the
                            ' helper column was added are still matched. The old ID is written
                            ' into the filter as a quoted string.
                            Where = "(Updated <> '1' Or Updated is Null) And IDLaufendes='" & CStr(dr("ID")) & "' And "
                            ' The Typ filter is needed because each old table has its own ID
                            ' sequence. An ID from laufende_Kosten only relinks Fixkosten
                            ' bookings, and one from laufende_Einnahmen only relinks Fixbezüge
                            ' bookings.
                            If YearTable.Name = "laufende_Kosten" Then
                                Where &= "Typ='Fixkosten'"
                            Else
                                Where &= "Typ='Fixbezüge'"
                            End If

                            'add new values
                            Val.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "IDLaufendes", .NewValue = IDLaufendes})
                            Val.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Updated", .NewValue = CStr(1)})

                            'add the values to the list
                            res.Add(New Contracts.Database.ITable.UpdateValues With {.Content = Val, .Where = Where})

                            'update all existing values
                            If Not DBI.UpdateLine(ConnectionString, NewTable, res) Then
                                ' A failed booking update is logged and ends the merge, so the
                                ' old tables are kept.
                                log.logger.write("---- die bestehenden Buchungen konnten nicht aktualisiert werden (" & CStr(dr("ID")) & ")! Return Code aus Function war False.", log.logger.logType.Error)
                                Return False
                            End If

                            'clear data
                            Data.Rows.Clear()
                        Next
                    End If

                    'give user information
                    log.logger.write("---- Tabelle " & YearTable.Name & " fertig.", log.logger.logType.normal)
                Next

                'give user information
                log.logger.write("---- Lösche Hilfsspalte in 'Buchungen'", log.logger.logType.normal)

                'delete column
                If Not DeleteColumn(ConnectionString, NewTable) Then Throw New Exception("Achtung!! Die Hilfspalte konnte nicht gelöscht werden. Update wird abgebrochen!")

                'give user information
                log.logger.write("+++ Bestehende laufende Buchungen wurden erfolgreich übernommen. +++", log.logger.logType.normal)

                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Update the athe table Vorlage
        ''' </summary>
        ''' <param name="ConnectionString">the connection string</param>
        ''' <returns>true, if update was successfull</returns>
        ''' <remarks></remarks>
        Private Function UpdateTemplateTable(ByVal ConnectionString As String) As Boolean
            'variables
            Dim DBI As Database.DatabaseInformation
            Dim NewTable As Contracts.Database.ITable.Table
            Dim Columns As List(Of Contracts.Database.ITable.Table.Column)
            Dim Val As List(Of Contracts.Database.ITable.UpdateValues.Values)
            Dim res As List(Of Contracts.Database.ITable.UpdateValues)
            Dim Where As String

            Try
                'create a new instance of database information
                NewTable = New Contracts.Database.ITable.Table With {.Name = "Vorlagen"}
                DBI = New Database.DatabaseInformation

                'give user information
                log.logger.write("+++ Die Tabelle Vorlagen wird nun angepasst. +++", log.logger.logType.normal)
                log.logger.write("---- Füge der Tabelle die neuen Spalten hinzu", log.logger.logType.normal)

                'build columns
                Columns = New List(Of Contracts.Database.ITable.Table.Column)
                ' Both new columns are VarChar(10) with default 0.
                Columns.Add(New Contracts.Database.ITable.Table.Column With {.Name = "UmbuchungID", .Typ = "VarChar(10) Default 0"})
                Columns.Add(New Contracts.Database.ITable.Table.Column With {.Name = "GegenkontoID", .Typ = "VarChar(10) Default 0"})

                NewTable.Spalten = Columns
                If Not AddColumn(ConnectionString, NewTable) Then Throw New Exception("Achtung!! Die neuen Spalten konnten nicht angelegt werden. Update wird abgebrochen!")

                'give user information
                log.logger.write("---- Allen bestehenden Datensätzen den Default-Wert geben", log.logger.logType.normal)

                'add value so fix the default values for already existing entries
                Val = New List(Of Contracts.Database.ITable.UpdateValues.Values)
                res = New List(Of Contracts.Database.ITable.UpdateValues)
                ' Every row with an ID matches, so all existing templates get '0' explicitly
                ' instead of relying on the column default.
                Where = "ID is Not Null"

                'add new values
                Val.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "UmbuchungID", .NewValue = CStr(0)})
                Val.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "GegenkontoID", .NewValue = CStr(0)})

                'add the values to the list
                res.Add(New Contracts.Database.ITable.UpdateValues With {.Content = Val, .Where = Where})

                'update all existing values
                If Not DBI.UpdateLine(ConnectionString, NewTable, res) Then
                    ' A failed update is only logged, and the function still returns True.
                    log.logger.write("---- die bestehenden Vorlagen konnten nicht aktualisiert! Return Code aus Function war False.", log.logger.logType.Error)
                End If

                'give user information
                log.logger.write("+++ Die Tabelle Vorlagen wurde erfolgreich angepasst. +++", log.logger.logType.normal)

                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Tables are dropped in list order. The first failure stops the loop, and tables dropped
        ''' before it stay dropped.
        ''' </summary>
        Public Function RemoveOldTables(ByVal ConnectionString As String, ByVal Tables As List(Of Contracts.Database.ITable.Table)) As Boolean
            Try
                'variables
                Dim DT As Contracts.Database.ITable

                'create a new instance of the table handler
                DT = New Finanzmanager.Database.Table

                'give user information
                log.logger.write("+++ Nicht mehr benötigte Tabellen entfernen +++", log.logger.logType.normal)

                'lets give the user information of the value table and remove it
                For Each tab In Tables
                    'give user information
                    log.logger.write("---- Lösche Tabelle '" & tab.Name & "'", log.logger.logType.normal)

                    'remove it now
                    If DT.DeleteTable(ConnectionString, tab) Then
                        'give user information
                        log.logger.write("----- Tabelle '" & tab.Name & "' erfolgreich gelöscht.", log.logger.logType.normal)
                    Else
                        'give user information
                        log.logger.write("----- Tabelle '" & tab.Name & "' konnte nicht gelöscht werden.", log.logger.logType.Error)
                        ' An exception from DeleteTable is passed on unchanged. Only a False
                        ' return is logged here.
                        Return False
                    End If
                Next

                'give user information
                log.logger.write("+++ Nicht mehr benötigte Tabellen wurden entfernt +++", log.logger.logType.normal)

                Return True
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' following function adds a column to a table
        ''' </summary>
        ''' <param name="ConnectionString">the connetion string for the zdatabase</param>
        ''' <param name="Tabelle">the table in which we add the column</param>
        ''' <returns>true if the column was added otherwise false</returns>
        ''' <remarks></remarks>
        Private Function AddColumn(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
            'variables
            Dim DT As Contracts.Database.ITable
            Dim DBI As Database.DatabaseInformation

            Try
                'create a new instance of our DatabaseHandler
                DT = New Finanzmanager.Database.Table
                DBI = New Database.DatabaseInformation

                'check if the table is there, if not stop
                If Not DBI.TableExists(ConnectionString, Tabelle.Name) Then Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")

                'check if we already have this column, if not create it
                If Not DT.ColumnExists(ConnectionString, Tabelle) Then
                    ' An existing column counts as success. The table must exist, otherwise an
                    ' exception is thrown.
                    If Not DT.AddColumn(ConnectionString, Tabelle) Then Return False
                End If

                Return True
            Catch ex As Exception
                ' Throw ex restarts the stack trace here, unlike the plain Throw in the other
                ' functions.
                Throw ex
            End Try
        End Function

        Private Function DeleteColumn(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
            'variables
            Dim DT As Contracts.Database.ITable
            Dim DBI As Database.DatabaseInformation

            Try
                'create a new instance of our DatabaseHandler
                DT = New Finanzmanager.Database.Table
                DBI = New Database.DatabaseInformation

                'check if the table is there, if not stop
                If Not DBI.TableExists(ConnectionString, Tabelle.Name) Then Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")

                'check if we have this column, if so delete it
                If DT.ColumnExists(ConnectionString, Tabelle) Then
                    ' A missing column counts as success, so a second call does not fail.
                    If Not DT.DeleteColumn(ConnectionString, Tabelle) Then Return False
                End If

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

    End Class
End Namespace
