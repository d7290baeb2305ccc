' Moves account categories out of the AccountTable column ParentNode into a separate
' AccountCategories table and links each account to its category by a numeric ID. UpdateDatabase
' first checks that AccountTable exists, then calls AccountCategories to create the category
' table, then calls UpdateAccountTable. UpdateAccountTable adds KategorieID, renames two columns,
' copies the distinct ParentNode values into AccountCategories, writes each new ID back into the
' matching rows and finally drops ParentNode. The helpers SpaltenUpdate, SpaltenUmbenennen and
' SpalteLöschen each check that the table exists and then change one column. A False from any step
' stops the chain, and exceptions reach UpdateDatabase, which wraps them.
Namespace Finanzmanager.DSU.Version
Public Class Version_5_1_4

#Region "private classes"
    ''' <summary>
    ''' Klasse beinhaltet Eigenschaften und Datentyp der anzulegenden Account-Kategorie
    ''' </summary>
    Private Class Kategorie

        ''' <summary>
        ''' Konstruktor der Klasse
        ''' </summary>
        Public Sub New()
            ' Name starts empty and ID starts at 0; the ID is only meaningful after the category
            ' has been passed to InsertLine in UpdateAccountTable.
            Name = String.Empty
            ID = 0
        End Sub

        ''' <summary>
        ''' enthält den Kategorienname die Tabelle
        ''' </summary>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Private _Name As String

        ''' <summary>
        ''' enthält die anzulegende KategorieID
        ''' </summary>
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property
        ''' <summary>
        ''' Backing field for ID; UpdateAccountTable reads it after InsertLine, both for the log and
        ''' as the value written into KategorieID.
        ''' </summary>
        Private _ID As Integer

    End Class
#End Region

#Region "public function"
    ''' <summary>
    ''' nimmt das Update der Datenbank vor
    ''' </summary>
    ''' <param name="ConnectionString">nimmt die Verbindungszeichenfolge entgegen</param>
    ''' <returns>gibt wahr, falls erfolgreich, wenn nicht, Fehler</returns>
    Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
        Try

            ' An empty Normal entry separates this update block from earlier output in the log.
            log.logger.Write("", log.logger.logType.Normal)
            log.logger.Write("Beginne Update der Datenbank auf Version '5.1.4.0' ...", log.logger.logType.Notice)

            log.logger.Write("-- Tabelle 'AccountTable' vorhanden, wenn nicht, kann hier abgebrochen werden?", log.logger.logType.Normal)
            Dim DBInfo As New Database.DatabaseInformation
            ' Without AccountTable there is nothing to migrate, so the method returns True and the
            ' caller treats the update as successful.
            If Not DBInfo.TableExists(ConnectionString, "AccountTable") Then
                log.logger.Write("-- die Tabelle 'AccountTable' existiert nicht, daher muss kein Update durchgeführt werden!", log.logger.logType.Normal)
                Return True
            End If

            ' The category table must exist before UpdateAccountTable inserts into it, so this
            ' call has to come first.
            If Not AccountCategories(ConnectionString) Then Return False

            If Not UpdateAccountTable(ConnectionString) Then Return False

            Return True
        Catch ex As Exception
            log.logger.Write(ex.Message, log.logger.logType.Error)
            ' The original exception is kept as InnerException, and the message gains a tag that
            ' names this update function.
            Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.1.4]", ex)
        Finally
            ' Runs on every exit path: the early True, a False from a step, success, and a thrown
            ' exception.
            log.logger.Write("Ende Updateblock Version '5.1.4.0'", log.logger.logType.Notice)
        End Try
    End Function
#End Region

#Region "private function"
    ''' <summary>
    ''' Update der Daten in der Tabelle
    ''' </summary>
    ''' <param name="ConnectionString">nimmt die Verbindungszeichenfolge entgegen</param>
    ''' <returns>gibt wahr falls erfolgreich, wenn nicht, Fehler</returns>
    Private Function UpdateAccountTable(ByVal ConnectionString As String) As Boolean
        Try
            log.logger.Write("+++ der Tabelle 'AccountTable' die neue Struktur verpassen +++", log.logger.logType.Normal)

            ' One Table object is reused for all steps on AccountTable; its Spalten list is
            ' replaced before each step to name the column that the helper should act on.
            Dim Tabelle As New Contracts.Database.ITable.Table
            Tabelle.Name = "AccountTable"

            Dim TabelleAccountCategorie As New Contracts.Database.ITable.Table
            TabelleAccountCategorie.Name = "AccountCategories"

            'neue Spalte 'KategorieID' anlegen..
            log.logger.Write("-- neue Spalte 'KategorieID' anlegen..", log.logger.logType.Normal)
            ' KategorieID is created as VarChar(5) and later receives the numeric category ID;
            ' SpaltenUpdate adds it only if it is missing, so a repeated run skips this step.
            Tabelle.Spalten = New List(Of Contracts.Database.ITable.Table.Column) From {
                New Contracts.Database.ITable.Table.Column With {
                    .Name = "KategorieID",
                    .Typ = "VarChar(5)"
                }
            }
            If Not SpaltenUpdate(ConnectionString, Tabelle) Then Return False

            'Spalten umbenennen..
            log.logger.Write("-- Spalte 'ChildNode' in 'Name' und 'Website' in 'Webseite' umbenennen..", log.logger.logType.Normal)
            ' The list is cleared here, but SpaltenUmbenennen replaces Spalten itself with the new
            ' column name before checking it.
            Tabelle.Spalten = New List(Of Contracts.Database.ITable.Table.Column)
            ' SpaltenUmbenennen throws if the target column already exists, so after one
            ' successful rename a second run stops here with an exception.
            If Not SpaltenUmbenennen(ConnectionString, Tabelle, "ChildNode", "Name") Then Return False
            If Not SpaltenUmbenennen(ConnectionString, Tabelle, "Website", "Webseite") Then Return False

            'Kategorien aus der Tabelle 'AccountTable' holen und in die Tabelle 'AccountCategories' einfügen
            log.logger.Write("-- die Kategorien in die Tabelle 'AccountCategories' umziehen..", log.logger.logType.Normal)

            'Kategorien aus der Tabelle 'AccountTable' holen
            log.logger.Write("--- alle vorhandenen Kategorien ermitteln..", log.logger.logType.Normal)
            ' ParentNode must be read before it is dropped at the end of this method, because it
            ' is the only source of the category names.
            Dim strSQL As String = "Select ParentNode From AccountTable"
            Dim tabelleDB As Contracts.Database.ITable = New Global.Finanzmanager.Database.Table()
            Dim kategorieList As New List(Of Kategorie)
            Dim dbTable As System.Data.DataSet = tabelleDB.ReadTable(ConnectionString, strSQL)
            ' If ReadTable returns Nothing, both the category copy and the ID assignment are
            ' skipped, and the method carries on to drop ParentNode.
            If Not IsNothing(dbTable) Then
                Dim dbTableRows As DataTable = dbTable.Tables(0)
                For Each row As System.Data.DataRow In dbTableRows.Rows
                    Dim kategorie As New Kategorie
                    ' DBNull becomes an empty string so that the emptiness check below filters out
                    ' rows without a category.
                    kategorie.Name = If(row("ParentNode").GetType.Equals(GetType(DBNull)), "", CStr(row("ParentNode")))

                    If Not String.IsNullOrEmpty(kategorie.Name) Then
                        ' Keeps only the first occurrence of each name: the rows "Bank", "Bank",
                        ' "Mail" and NULL give two categories, "Bank" and "Mail".
                        If IsNothing(kategorieList.Find(Function(item) item.Name = kategorie.Name)) Then
                            kategorieList.Add(kategorie)
                        End If
                    End If
                Next

                log.logger.Write("--- es wurden insgesamt " & kategorieList.Count & " anzulegende Kategorien ermitteln..", log.logger.logType.Normal)

                log.logger.Write("---- alle vorhandenen Kategorien in die neue Tabelle übernehmen..", log.logger.logType.Normal)

                'Kategorien anlegen
                For Each kat As Kategorie In kategorieList
                    ' Each category gets its own single-row DataTable with one Name column, which
                    ' is the shape passed to InsertLine.
                    Dim kat_dtab As New DataTable
                    Dim kat_drow As DataRow = kat_dtab.NewRow
                    kat_dtab.Columns.Add("Name", GetType(System.String))
                    kat_drow("Name") = kat.Name
                    kat_dtab.Rows.Add(kat_drow)

                    ' A failed insert throws instead of returning False, so the rest of the
                    ' migration is aborted; categories inserted before the failure are not removed
                    ' here.
                    If Not tabelleDB.InsertLine(ConnectionString, TabelleAccountCategorie, kat_dtab, kat.ID) Then Throw New Exception("Kategorie '" & kat.Name & "' konnte nicht angelegte werden")
                    log.logger.Write("----- Kategorie '" & kat.Name & "' wurde mit der ID " & kat.ID & " angelegt", log.logger.logType.Normal)
                Next
                log.logger.Write("--- die neu angelegten IDs den entsprechenden Datensätzen zuordnen..", log.logger.logType.Normal)

                For Each kat As Kategorie In kategorieList
                    Dim usList As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                    ' Sets KategorieID to the ID that InsertLine left in kat.ID.
                    usList.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "KategorieID", .NewValue = kat.ID})
                    Dim uList As New List(Of Contracts.Database.ITable.UpdateValues)
                    ' Single quotes are doubled so the name is a valid SQL literal: O'Neil becomes
                    ' ParentNode='O''Neil'. The WHERE clause updates every account that carries
                    ' this category name in a single call.
                    uList.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "ParentNode='" & kat.Name.Replace("'", "''") & "'", .Content = usList})
                    If Not tabelleDB.UpdateLine(ConnectionString, Tabelle, uList) Then Throw New Exception("Kategorie '" & kat.Name & "' konnte nicht ihren Datensätzen zugeordnet werden.")
                Next
            End If


            'nicht mehr benötigte Spalte 'ParentNode' löschen
            log.logger.Write("-- nicht mehr benötigte Spalte 'ParentNode' löschen..", log.logger.logType.Normal)
            ' ParentNode is dropped only at the end, after its values have been turned into
            ' category rows and IDs.
            Tabelle.Spalten = New List(Of Contracts.Database.ITable.Table.Column) From {
                New Contracts.Database.ITable.Table.Column With {
                    .Name = "ParentNode"
                }
            }
            ' SpalteLöschen deletes the column only if it is still present, so a column that is
            ' already gone does not cause an error.
            If Not SpalteLöschen(ConnectionString, Tabelle) Then Return False

            log.logger.Write("+++ Strukturupdate der Tabelle 'AccountTable' abgeschlossen +++", log.logger.logType.Normal)
            Return True
        Catch ex As Exception
            ' Rethrows the exception unchanged so that UpdateDatabase can log and wrap it.
            Throw
        End Try

    End Function


    ''' <summary>
    ''' nimmt die Anpassung für die Tabelle AccountTable vor
    ''' </summary>
    ''' <param name="ConnectionString">Verbindungszeichenfolge</param>
    ''' <returns>gibt wahr bei Erfolg, sonst eine Exception</returns>
    Private Function AccountCategories(ByVal ConnectionString As String) As Boolean
        Try
            Dim TableDB As Contracts.Database.ITable
            Dim DatabaseInfo As Database.DatabaseInformation

            DatabaseInfo = New Database.DatabaseInformation
            TableDB = New Global.Finanzmanager.Database.Table

            log.logger.Write("+++ Anpassung für Tabelle 'AccountTable' durchführen +++", log.logger.logType.Normal)


            'Neue Tabelle 'AccountCategories' anlegen
            log.logger.Write("-- Neue Tabelle 'AccountCategories' anlegen..", log.logger.logType.Normal)
            ' AccountCategories gets an ID primary key that is created with the table, a Name
            ' column of Text(255) and a ParentID column of VarChar(5), which is not filled
            ' anywhere in this class.
            Dim TableAccountCategorie As New Contracts.Database.ITable.Table With {
                    .Name = "AccountCategories",
                    .PrimaryKey = "ID",
                    .CreatePrimaryKey = True,
                    .Spalten = New List(Of Contracts.Database.ITable.Table.Column) From {
                        New Contracts.Database.ITable.Table.Column With {
                            .Name = "Name",
                            .Typ = "Text(255)"
                        },
                        New Contracts.Database.ITable.Table.Column With {
                            .Name = "ParentID",
                            .Typ = "VarChar(5)"
                        }
                    }
            }
            log.logger.Write("-- muss 'AccountCategories' anlegt werden?", log.logger.logType.Normal)
            ' The table is created only when it is absent; an existing AccountCategories table is
            ' used as it is, and its columns are not compared with this definition.
            If Not DatabaseInfo.TableExists(ConnectionString, "AccountCategories") Then
                log.logger.Write("--- 'AccountCategories' wird anlegt..", log.logger.logType.Normal)
                ' A failed create returns False, and UpdateDatabase then stops before any change
                ' is made to AccountTable.
                If Not TableDB.CreateTable(ConnectionString, TableAccountCategorie) Then
                    Return False
                End If
            End If

            log.logger.Write("+++ Anpassung für Tabelle 'AccountTable' durchgeführt +++", log.logger.logType.Normal)
            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "privat procedures"
    ''' <summary>
    ''' Adds the columns named in Tabelle.Spalten if ColumnExists reports them missing. A missing
    ''' table throws, a failed AddColumn returns False, and an existing column counts as success.
    ''' </summary>
    Private Function SpaltenUpdate(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
        Try
            Dim TableDB As Contracts.Database.ITable = New Global.Finanzmanager.Database.Table
            Dim DatabaseInfo As New Database.DatabaseInformation

            If Not DatabaseInfo.TableExists(ConnectionString, Tabelle.Name) Then
                Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
            End If

            If Not TableDB.ColumnExists(ConnectionString, Tabelle) Then
                If Not TableDB.AddColumn(ConnectionString, Tabelle) Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mirror of SpaltenUpdate: deletes the columns in Tabelle.Spalten only if ColumnExists finds
    ''' them. A missing table throws, a failed DeleteColumn returns False, and an absent column
    ''' counts as success.
    ''' </summary>
    Private Function SpalteLöschen(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
        Try
            Dim TableDB As Contracts.Database.ITable = New Global.Finanzmanager.Database.Table
            Dim DatabaseInfo As New Database.DatabaseInformation

            If Not DatabaseInfo.TableExists(ConnectionString, Tabelle.Name) Then
                Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
            End If

            If TableDB.ColumnExists(ConnectionString, Tabelle) Then
                If Not TableDB.DeleteColumn(ConnectionString, Tabelle) Then
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Renames SpalteAlt to SpalteNeu on Tabelle.Name. A missing table throws, an existing target
    ''' column throws, and a failed RenameColumn returns False.
    ''' </summary>
    Private Function SpaltenUmbenennen(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table, ByVal SpalteAlt As String, ByVal SpalteNeu As String) As Boolean
        Try
            Dim TableDB As Contracts.Database.ITable = New Global.Finanzmanager.Database.Table
            Dim DatabaseInfo As New Database.DatabaseInformation

            If Not DatabaseInfo.TableExists(ConnectionString, Tabelle.Name) Then
                Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
            End If

            ' Overwrites the caller's Spalten list with the new name, so ColumnExists tests
            ' whether the target already exists; the caller's Table object keeps this list
            ' afterwards.
            Tabelle.Spalten = New List(Of Contracts.Database.ITable.Table.Column) From {
                    New Contracts.Database.ITable.Table.Column With {
                        .Name = SpalteNeu
                    }
               }

            If Not TableDB.ColumnExists(ConnectionString, Tabelle) Then
                ' The existence of SpalteAlt is not checked here; the outcome is whatever
                ' RenameColumn returns for it.
                If Not TableDB.RenameColumn(ConnectionString, Tabelle, SpalteAlt, SpalteNeu) Then
                    Return False
                End If
            Else
                Throw New Exception("Spalte '" & SpalteNeu & "' gibt es bereits!")
            End If

            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
End Namespace
