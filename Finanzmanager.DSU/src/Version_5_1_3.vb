' Migrates a database schema to version 5.1.3. It adds a logical isUmbuchung column to the
' recurring income and cost tables, the Vorlagen table and every year table, then adjusts the
' Kategorien columns. It also creates DokKategorien, moves each distinct ParentNode text of
' Dateien into that table as a row, and writes the row's ID back into ParentNode before renaming
' the columns of Dateien. UpdateDatabase runs UpdateTabellen before DokKategorien, and the first
' helper that returns False stops the whole update. Helper exceptions propagate to UpdateDatabase,
' which logs them and rethrows them wrapped.
Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.DSU.log
Imports Finanzmanager.DSU.Database
Imports Finanzmanager.Database

Namespace Finanzmanager.DSU.Version
    Public Class Version_5_1_3

        ''' <summary>
        ''' Returns True only when both steps succeed. On failure it returns False without running
        ''' the later step, or it throws a new exception whose message adds a function marker and
        ''' whose inner exception is the original.
        ''' </summary>
        Public Function UpdateDatabase(ConnectionString As String) As Boolean

            Try
                ' Writes an empty line as a visual separator before this update's log block.
                logger.Write("", logger.logType.Normal)
                logger.Write("Beginne Update der Datenbank auf Version '5.1.3.0' ...", logger.logType.Notice)

                ' Spalten der Tabellen aktualisieren
                If Not UpdateTabellen(ConnectionString) Then Return False
                ' Alle Dokumente durchgehen und auf gleiche Kategorien überprüfen. Nummeriere die Kategorien neu durch
                ' und trage diese neu in die Datenbank ein. Die neue erzeugte ID muss bei allen den selben Dokumenten
                ' eingetragen werden.
                If Not DokKategorien(ConnectionString) Then Return False

                Return True
            Catch ex As Exception
                logger.Write(ex.Message, logger.logType.Error)
                Throw New Exception(ex.Message & vbCrLf & "Function: [UpdateDatabase V5.1.3]", ex)
            Finally
                ' The end marker is logged on every path: success, an early False return, or a
                ' thrown exception.
                logger.Write("Ende Updateblock Version '5.1.3.0'", logger.logType.Notice)
            End Try

        End Function

        ''' <summary>
        ''' Adds the isUmbuchung column wherever it is missing and changes the Kategorien table. It
        ''' returns False as soon as any single table operation reports failure.
        ''' </summary>
        Private Function UpdateTabellen(ConnectionString As String) As Boolean

            Try
                ' Spalte "isUmbuchung" der Tabellen "laufende_Einnahmen" und "laufende_Kosten" hinzufügen
                Dim newColumns As New List(Of ITable.Table.Column)
                ' The same one-column list is assigned to every table below. The Typ text is
                ' passed through as the column type definition.
                newColumns.Add(New ITable.Table.Column With {.Name = "isUmbuchung", .Typ = "Logical Default False"})

                logger.Write("+++ Spalte 'isUmbuchung' der Tabelle 'laufende_Einnahmen' hinzufügen +++", logger.logType.Normal)
                Dim Tabelle As ITable.Table = New ITable.Table With {.Name = "laufende_Einnahmen", .Spalten = newColumns}
                ' SpaltenUpdate throws if the table does not exist, so a missing fixed table
                ' aborts the update with an exception rather than returning False.
                If Not SpaltenUpdate(ConnectionString, Tabelle) Then Return False

                logger.Write("-- Spalte 'isUmbuchung' der Tabelle 'laufende_Kosten' hinzufügen..", logger.logType.Normal)
                Tabelle = New ITable.Table With {.Name = "laufende_Kosten", .Spalten = newColumns}
                If Not SpaltenUpdate(ConnectionString, Tabelle) Then Return False

                logger.Write("-- Spalte 'isUmbuchung' der Tabelle 'Vorlagen' hinzufügen..", logger.logType.Normal)
                Tabelle = New ITable.Table With {.Name = "Vorlagen", .Spalten = newColumns}
                If Not SpaltenUpdate(ConnectionString, Tabelle) Then Return False

                ' Spalte "isUmbuchung" In allen Jahrestabellen hinzufügen
                Dim infoClass = New DatabaseInformation
                logger.Write("-- Spalte 'isUmbuchung' den Jahrestabellen hinzufügen..", logger.logType.Normal)
                ' The loop reuses the Tabelle variable. Each year table returned gets the new
                ' column list assigned before the check-and-add.
                For Each Tabelle In infoClass.GetYearTables(ConnectionString)
                    logger.Write("--- Spalte 'isUmbuchung' '" & Tabelle.Name & "' hinzufügen..", logger.logType.Normal)
                    Tabelle.Spalten = newColumns
                    If Not SpaltenUpdate(ConnectionString, Tabelle) Then Return False
                Next

                ' Tabelle "Kategorien": Spalte "Verwendungszweck" umbenennen in "Name"
                ' und den Typ der Spalte "ParentID" auf VarChar(5) ändern
                logger.Write("+++ Umbenennen der Spalte 'Verwendungszweck' in 'Name' und verändern des Spaltentyps +++", logger.logType.Normal)
                logger.Write("-- Umbenennen der Spalte 'Verwendungszweck' in 'Name'..", logger.logType.Normal)
                Dim Database As ITable = New Table
                Tabelle = New ITable.Table With {.Name = "Kategorien", .Spalten = newColumns}
                ' Unlike the column additions, the rename is not preceded by an existence check,
                ' so a repeated run depends on how RenameColumn handles an already renamed column.
                If Not Database.RenameColumn(ConnectionString, Tabelle, "Verwendungszweck", "Name") Then Return False
                logger.Write("-- Spaltentyp ändern auf VarChar(5)..", logger.logType.Normal)
                If Not Database.ChangeColumnType(ConnectionString, Tabelle, New ITable.Table.Column With {.Name = "ParentID", .Typ = "VarChar(5)"}) Then Return False

                Return True

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Returns True when Dateien is missing or its ParentNode column is already gone, so these
        ''' cases count as success with nothing left to migrate. The table definition built here is
        ''' used both to create DokKategorien and as the target of each insert.
        ''' </summary>
        Private Function DokKategorien(ConnectionString As String) As Boolean

            Try
                Dim infoClass As New DatabaseInformation
                Dim Database As ITable = New Table

                logger.Write("+++ Anpassung für Tabelle 'Dateien' durchführen +++", logger.logType.Normal)
                logger.Write("-- Neue Tabelle 'DokKategorien' anlegen..", logger.logType.Normal)
                Dim createTable As New Finanzmanager.Contracts.Database.ITable.Table With {.Name = "DokKategorien", .PrimaryKey = "ID", .CreatePrimaryKey = True}
                createTable.Spalten = New List(Of ITable.Table.Column) From {
                                              New ITable.Table.Column With {.Name = "Name", .Typ = "Text(255)"},
                                              New ITable.Table.Column With {.Name = "ParentID", .Typ = "VarChar(5)"}}
                logger.Write("-- muss 'DokKategorien' anlegt werden?", logger.logType.Normal)
                ' The table is created only when absent, so a repeated run keeps the existing
                ' categories.
                If Not infoClass.TableExists(ConnectionString, "DokKategorien") Then
                    logger.Write("--- 'DokKategorien' wird anlegt..", logger.logType.Normal)
                    If Not Database.CreateTable(ConnectionString, createTable) Then Return False
                End If

                logger.Write("-- Tabelle 'Dateien' vorhanden, wenn nicht, kann hier abgebrochen werden?", logger.logType.Normal)
                If Not infoClass.TableExists(ConnectionString, "Dateien") Then
                    Return True
                End If

                logger.Write("-- Tabelle 'Dateien' ist vorhanden und das Update wird fortgesetzt!", logger.logType.Normal)
                Dim Tabelle As New ITable.Table With {.Name = "Dateien"}

                ' Prüfe ob Spalte 'ParentNode' bereits umbenannt wurde, aufgrund dieser Spalte werden anschließend
                ' die Kategorien ausgelesen und in die neue Datenbank übernommen
                If Not Database.ColumnExists(ConnectionString, New ITable.Table With {.Name = "Dateien", .Spalten = New List(Of ITable.Table.Column) From {New ITable.Table.Column With {.Name = "ParentNode"}}}) Then Return True

                logger.Write("--- Alle Kategorien auslesen und in die neue Datenbank übernehmen..", logger.logType.Normal)
                ' Only rows with a non-null ID are read, and only their ParentNode values are
                ' loaded.
                Dim myDataSet As DataSet = Database.ReadTable(ConnectionString, "Select ParentNode From Dateien Where ID Is Not Null")
                Dim readFolder As New List(Of String)
                If Not IsNothing(myDataSet.Tables(0)) Then
                    For Each Row As DataRow In myDataSet.Tables(0).Rows
                        ' Collects each non-null name once, in the order first seen, with
                        ' case-sensitive comparison. For example, rows "Bank", "Bank", null,
                        ' "Steuer" give the list ["Bank", "Steuer"].
                        If Not IsDBNull(Row.Item(0)) AndAlso Not readFolder.Contains(CStr(Row.Item(0))) Then
                            readFolder.Add(CStr(Row.Item(0)))
                        End If
                    Next

                    ' Each distinct name becomes one DokKategorien row carrying only Name. The
                    ' value left in insertedID after the insert is then written into every
                    ' matching Dateien row, so "Bank" inserted with ID 7 turns each ParentNode
                    ' 'Bank' into 7.
                    For Each item As String In readFolder
                        Dim insertedID As Integer = 0
                        Dim newDT As New DataTable
                        Dim newRow As DataRow = newDT.NewRow
                        newDT.Columns.Add("Name")
                        newRow(0) = item
                        newDT.Rows.Add(newRow)
                        logger.Write("--- Neue Kategorie in die Tabelle übernehmen..", logger.logType.Normal)
                        If Not Database.InsertLine(ConnectionString, createTable, newDT, insertedID) Then Return False
                        logger.Write("--- Alle gleichen ParentNodes mit der neuen ID ersetzen..", logger.logType.Normal)
                        ' The numeric ID is stored while the column still has its old text type;
                        ' the type change happens only at the end.
                        Dim updateValue As New ITable.UpdateValues.Values With {.Column = "ParentNode", .NewValue = insertedID}
                        If Not Database.UpdateLine(ConnectionString, Tabelle, New List(Of ITable.UpdateValues) From {
                                                        New ITable.UpdateValues With {
                                                            .Content = New List(Of ITable.UpdateValues.Values) From {
                                                                updateValue
                                                                },
                                                            .Where = "ParentNode = '" & item.Replace("'", "''") & "'"
                                                            }}) Then Return False
                    Next
                End If

                ' Alte Spalten 'ParentNode' umbenennen in 'KategorieID' und Spaltentyp <> Text 255
                ' 'ChildNode' umbenennen in "Name"
                logger.Write("-- Zum Schluss noch die Spalte 'ParentNode' in 'KategorieID' und 'ChildNode' in 'Name' umbenennen..", logger.logType.Normal)
                logger.Write("--- Spalte 'ParentNode' in 'KategorieID' umbenennen..", logger.logType.Normal)
                ' The rename must follow the value replacement, because the Where clause above
                ' still refers to ParentNode.
                If Not Database.RenameColumn(ConnectionString, Tabelle, "ParentNode", "KategorieID") Then Return False
                logger.Write("--- Spalte 'ChildNode' in 'Name' umbenennen..", logger.logType.Normal)
                If Not Database.RenameColumn(ConnectionString, Tabelle, "ChildNode", "Name") Then Return False
                logger.Write("--- Spaltentyp von 'KategorieID' auf VarChar(5) abändern..", logger.logType.Normal)
                ' The type change uses the new name, so it must run after the rename.
                If Not Database.ChangeColumnType(ConnectionString, Tabelle, New ITable.Table.Column With {.Name = "KategorieID", .Typ = "VarChar(5)"}) Then Return False

                Return True

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Adds the columns of the given table only when ColumnExists reports them missing. It
        ''' returns False only when that add fails, which makes repeated runs harmless for columns
        ''' that already exist.
        ''' </summary>
        Private Function SpaltenUpdate(ConnectionString As String, Tabelle As ITable.Table) As Boolean

            Try
                Dim Database As ITable = New Table

                Dim infoClass As New DatabaseInformation
                If Not infoClass.TableExists(ConnectionString, Tabelle.Name) Then
                    ' A missing table is treated as an error, not as a False result, so it ends up
                    ' in UpdateDatabase's catch block.
                    Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
                End If

                ' Tabelle überprüfen und Spalten ggf. anlegen
                If Not Database.ColumnExists(ConnectionString, Tabelle) AndAlso _
                        Not Database.AddColumn(ConnectionString, Tabelle) Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                Throw ex
            End Try

        End Function

    End Class
End Namespace
