' Brings a database up to the 5.1.0 layout in two passes. UpdateTabellen first adds a KontoID
' column to every year table and to laufende_Einnahmen, laufende_Kosten and Vorlagen, then writes
' "0" into KontoID on each of their rows. UpdateEachRecord then walks the rows of every year
' table. It rewrites a Monat value that disagrees with the row's Datum, and it moves a row whose
' Datum lies in another year into that year's table, creating the table when needed. A False from
' either pass stops the update, and exceptions reach the caller with the version tag added.
Imports DSU.Database

Namespace Finanzmanager.DSU.Version
    Public Class Version_5_1_0
        ''' <summary>
        ''' Returns False as soon as either pass reports False. It rethrows any exception with the
        ''' version tag appended to the message and the original kept as inner exception.
        ''' </summary>
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            Try
                'Check Tabellen + Spalten
                If Not UpdateTabellen(ConnectionString) Then Return False

                ' Runs after the column pass, so every source year table already has KontoID when
                ' its rows are copied into a newly created year table, whose schema also lists
                ' KontoID.
                If Not UpdateEachRecord(ConnectionString) Then Return False

                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.1.0]", ex)
            End Try
        End Function

        Private Function UpdateTabellen(ByVal ConnectionString As String) As Boolean
            Try
                'Spalten.. die in jeder Tabelle zu finden sind (Übersicht + Liste/Liste)
                Dim NeueSpalten As New List(Of Contracts.Database.ITable.Table.Column)
                ' The same one-entry list is attached to every table below, so SpaltenUpdate
                ' checks and adds just KontoID. The value pass further down writes "0" into
                ' existing rows independently of the column default.
                NeueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "KontoID", .Typ = "VarChar(10) Default 0"})

                'Check Jahrestabellen
                Dim DBI As New DatabaseInformation
                For Each tbl In DBI.GetYearTables(ConnectionString)
                    ' Replaces whatever column list the returned table object carried, so only
                    ' KontoID is checked for this table.
                    tbl.Spalten = NeueSpalten

                    ' A missing table throws inside SpaltenUpdate, while a failed AddColumn
                    ' returns False and skips the remaining tables.
                    If Not SpaltenUpdate(ConnectionString, tbl) Then Return False
                Next

                ' These three fixed tables are named explicitly, so a database lacking any of them
                ' stops the update with an exception from SpaltenUpdate.
                Dim T = New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen",
                               .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                T = New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten",
                .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                T = New Contracts.Database.ITable.Table With {.Name = "Vorlagen",
                .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                'Update Rest
                Dim UpdateContentOwn As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                UpdateContentOwn.Add(New Contracts.Database.ITable.UpdateValues.Values With {
                                                       .Column = "KontoID",
                                                       .NewValue = "0"})

                Dim ValueUpdateOwn As New List(Of Contracts.Database.ITable.UpdateValues)
                ' The Where text matches every row that has an ID, so every existing row ends up
                ' with KontoID "0".
                ValueUpdateOwn.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "Where ID is not null",
                                                                                   .Content = UpdateContentOwn})

                Dim tblN As Contracts.Database.ITable = New Global.Database.Table

                'Update Jahrestabellen
                For Each tbl In DBI.GetYearTables(ConnectionString)
                    ' Tables are updated one by one, so a False here leaves earlier tables updated
                    ' and later ones untouched.
                    If Not tblN.UpdateLine(ConnectionString, tbl, ValueUpdateOwn) Then Return False
                Next

                'Update Laufende Einnahmen / Ausgaben und Vorlagen
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"}, ValueUpdateOwn) Then Return False
                ' These Table objects carry only a name, because the values list already names the
                ' column to set.
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"}, ValueUpdateOwn) Then Return False
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, ValueUpdateOwn) Then Return False

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Throws when the table itself is missing and adds the listed column only when
        ''' ColumnExists reports it absent, so a second run adds nothing. It returns False only when
        ''' AddColumn fails.
        ''' </summary>
        Private Function SpaltenUpdate(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
            Try
                Dim T As Contracts.Database.ITable = New Global.Database.Table

                Dim DBI As New DatabaseInformation
                If Not DBI.TableExists(ConnectionString, Tabelle.Name) Then Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
                If Not T.ColumnExists(ConnectionString, Tabelle) Then
                    If Not T.AddColumn(ConnectionString, Tabelle) Then Return False
                End If

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' For each row of each year table, compares Datum with the Monat column and with the table
        ''' name read as a year. A month mismatch within the right year is fixed in place, and a
        ''' year mismatch moves the row.
        ''' </summary>
        Private Function UpdateEachRecord(ByVal ConnectionString As String) As Boolean
            Try
                'Alle Jahrestabellen durchgehen. Prüfen, ob der Monat stimmt / ggf. korrigieren!
                Dim DBI As New DatabaseInformation
                Dim DB As Contracts.Database.ITable = New Global.Database.Table

                Dim ds As DataSet

                For Each Tbl In DBI.GetYearTables(ConnectionString)
                    ' Loads the whole table into memory first, so the inserts and deletes below
                    ' act on the database while the loop walks this in-memory copy.
                    ds = DB.ReadTable(ConnectionString, "Select * From " & Tbl.Name)
                    If Not IsNothing(ds) Then
                        If ds.Tables.Count > 0 Then
                            Dim dt As DataTable = ds.Tables(0)

                            For Each row As DataRow In dt.Rows
                                ' Any exception while handling one row, such as an unconvertible
                                ' Datum or Monat, is caught here and the loop continues with the
                                ' next row.
                                Try
                                    Dim D = CDate(row("Datum"))
                                    ' Example: in table 2015, a Datum in month 3 of 2015 with
                                    ' Monat 2 fails only the month test and takes the Else branch.
                                    ' A Datum in month 3 of 2016 fails the year test, and the row
                                    ' moves to table 2016 with Monat 3.
                                    If D.Month <> CInt(row("Monat")) OrElse D.Year <> CInt(Tbl.Name) Then
                                        If D.Year <> CInt(Tbl.Name) Then
                                            ' The target table name is the year as text, the same
                                            ' form that CInt(Tbl.Name) reads back.
                                            Dim ExTableName = CStr(D.Year)
                                            'Neue Jahr-Tabelle
                                            If Not DB.TableExists(ConnectionString, New Contracts.Database.ITable.Table With {.Name = ExTableName}) Then
                                                Dim neueSpalten As New List(Of Contracts.Database.ITable.Table.Column)
                                                'Spalten.. die in jeder Tabelle zu finden sind (Übersicht + Liste/Liste)
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Datum", .Typ = "DateTime"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Verwendungszweck", .Typ = "Memo"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Betrag", .Typ = "Currency DEFAULT 0.0"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Kategorie", .Typ = "Text(255)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "KategorieID", .Typ = "VarChar(10)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Notiz", .Typ = "Memo"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Art", .Typ = "VarChar(10)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Typ", .Typ = "VarChar(10)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "UserID", .Typ = "VarChar(3)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "Monat", .Typ = "VarChar(10)"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "IDLaufendes", .Typ = "VarChar(10) Default -1"})
                                                neueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "KontoID", .Typ = "VarChar(10) Default 0"})

                                                If Not DB.CreateTable(ConnectionString, New Contracts.Database.ITable.Table With {
                                                                                           .CreatePrimaryKey = True,
                                                                                           .PrimaryKey = "ID",
                                                                                           .Name = ExTableName,
                                                                                           .Spalten = neueSpalten}) Then
                                                    ' The per-row handler catches this exception, so
                                                    ' when the create fails the row stays where it is
                                                    ' and the loop moves on.
                                                    Throw New Exception("Tabelle konnte nicht angelegt werden. Function [UpdateEachRecord]")
                                                End If
                                            End If

                                            ' Monat is corrected on the in-memory row before the
                                            ' copy, so the inserted row already carries the right
                                            ' month.
                                            row("Monat") = CByte(D.Month)

                                            ' This one-row scratch table hands the row to
                                            ' InsertLine in DataTable form.
                                            Dim dtTmp As New DataTable
                                            Dim neueRow = dtTmp.NewRow

                                            'Übertragung DataRow 
                                            For Each col As DataColumn In dt.Columns
                                                ' ID is left out of the copy, compared
                                                ' case-insensitively, so the source key value is not
                                                ' written into the target table.
                                                If LCase(col.ColumnName) <> LCase("ID") Then
                                                    ' A DataColumn created from a name alone has the
                                                    ' String type, so the scratch table holds the copied
                                                    ' values as text.
                                                    dtTmp.Columns.Add(New DataColumn(col.ColumnName))
                                                    neueRow(col.ColumnName) = row(col.ColumnName)
                                                End If
                                            Next

                                            dtTmp.Rows.Add(neueRow)

                                            DB.InsertLine(ConnectionString,
                                                          New Contracts.Database.ITable.Table With {.Name = CStr(D.Year)},
                                                          dtTmp)

                                            ' The delete runs after the insert and finds the
                                            ' source row by its ID, so the row leaves the old year
                                            ' table only after its copy has been passed to the new
                                            ' one.
                                            DB.DeleteLine(ConnectionString, Tbl, "ID=" & CStr(row("ID")))
                                        Else
                                            'Existierende Tabelle
                                            Dim uc As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                                            ' In the same-year case only Monat is rewritten, on
                                            ' the existing row selected by its ID.
                                            uc.Add(New Contracts.Database.ITable.UpdateValues.Values With { _
                                                                                         .Column = "Monat", _
                                                                                         .NewValue = CByte(D.Month)})

                                            Dim vu As New List(Of Contracts.Database.ITable.UpdateValues)
                                            vu.Add(New Contracts.Database.ITable.UpdateValues With { _
                        .Where = "ID=" & CStr(row("ID")), _
                        .Content = uc})

                                            DB.UpdateLine(ConnectionString, _
                                                          Tbl, _
                                                          vu)
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    End If
                Next

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

    End Class
End Namespace
