Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.Database
Imports Finanzmanager.DSU.log

Namespace Finanzmanager.DSU.Version
    
    Public Class Version_5_2_1

#Region "+++++ Public Methods +++++"

        ''' <summary>
        ''' Updatet die Datenbank, um die neuen Änderungen hier zu implementieren.
        ''' </summary>
        ''' <param name="ConnectionString">Enthält das ConnectionString.</param>
        ''' <returns>Gibt zurück ob das Update erfolgreich umgesetzt wurde.</returns>
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            Try
                logger.Write("", logger.logType.Normal)
                logger.Write("Beginne Update der Datenbank auf Version '5.2.1.0' ...", logger.logType.Notice)

#Region "----- Konten -----"
                logger.Write("- Starte Update der Tabelle 'Konten' -", logger.logType.Normal)
                ' UpdateBankAccountTable either returns True or throws, so a failure reaches the
                ' Catch below rather than this early return.
                If Not UpdateBankAccountTable(ConnectionString) Then Return False
                logger.Write("- Ende Update der Tabelle 'Konten' -", logger.logType.Normal)
#End Region

                Return True

            Catch ex As Exception
                logger.Write(ex.Message, logger.logType.Error)
                ' The original exception is kept as InnerException and a function label is
                ' appended to the message, so the caller sees where the update stopped without
                ' losing the original stack trace.
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.2.0]", ex)

            Finally
                ' This runs after success, after the early return and after an exception, so the
                ' log always shows where this version block ends.
                logger.Write("Ende Updateblock Version '5.2.1.0'", logger.logType.Notice)

            End Try
        End Function

        Private Function UpdateBankAccountTable(ByVal ConnectionString As String) As Boolean
            Try
                Dim Tabelle As New ITable.Table With {.Name = "Konten"}
                Dim dbInformation As New Database.DatabaseInformation


                ' Neue Spalten hinzufügen.
                logger.Write("+++ Die Tabelle Konten wird nun angepasst. +++", logger.logType.Normal)

                logger.Write("---- Füge der Tabelle die neuen Spalten hinzu", logger.logType.Normal)
                ' Only the columns listed here are checked and added; the table name set above
                ' selects which table receives them.
                Tabelle.Spalten = New List(Of ITable.Table.Column)
                Tabelle.Spalten.Add(New ITable.Table.Column With {.Name = "Notiz", .Typ = "Memo"})

                ' A False result from AddColumn becomes an exception here, so this method never
                ' returns False and UpdateDatabase aborts through its Catch.
                If Not AddColumn(ConnectionString, Tabelle) Then Throw New Exception("Achtung!! Die neuen Spalten konnten nicht angelegt werden. Update wird abgebrochen!")

                logger.Write("+++ Die Tabelle Konten wurde erfolgreich angepasst. +++", logger.logType.Normal)
                Return True


            Catch ex As Exception
                Throw

            End Try
        End Function

        ''' <summary>
        ''' Entfernt unnötige Tabellen, wenn diese vorhanden sind.
        ''' </summary>
        ''' <param name="ConnectionString">Enthält den ConnectionString, um auf die Datenbank zugreifen zu können.</param>
        ''' <param name="Tables">Enthält die zu löschenden Tabellen.</param>
        ''' <returns>Gibt zurück ob die Anfrage erfolgreich bearbeitet wurde.</returns>
        Public Function RemoveOldTables(ByVal ConnectionString As String, ByVal Tables As List(Of ITable.Table)) As Boolean
            Try
                Dim dbTable As ITable = New Table()

                logger.Write("+++ Nicht mehr benötigte Tabellen entfernen +++", logger.logType.Normal)

                ' Tables are dropped in list order. An empty list deletes nothing and returns
                ' True.
                For Each Tab As ITable.Table In Tables
                    logger.Write("---- Lösche Tabelle '" & Tab.Name & "'", logger.logType.Normal)

                    If dbTable.DeleteTable(ConnectionString, Tab) Then
                        logger.Write("----- Tabelle '" & Tab.Name & "' erfolgreich gelöscht.", logger.logType.Normal)

                    Else
                        logger.Write("----- Tabelle '" & Tab.Name & "' konnte nicht gelöscht werden.", logger.logType.Error)
                        ' The loop stops at the first table that cannot be deleted; tables deleted
                        ' earlier in the loop stay deleted.
                        Return False

                    End If
                Next

                logger.Write("+++ Nicht mehr benötigte Tabellen wurden entfernt +++", logger.logType.Normal)
                Return True


            Catch ex As Exception
                Throw

            End Try
        End Function

        ''' <summary>
        ''' The columns in Tabelle are added only when ColumnExists reports them missing, so running
        ''' the update again on an already migrated table changes nothing. A missing table is
        ''' reported as an exception, not as a False result.
        ''' </summary>
        Private Function AddColumn(ByVal ConnectionString As String, ByVal Tabelle As ITable.Table) As Boolean
            Try
                Dim dbTable As ITable = New Table()
                Dim dbInformation As New Database.DatabaseInformation


                ' Parameter prüfen.
                If Not dbInformation.TableExists(ConnectionString, Tabelle.Name) Then
                    Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
                End If

                ' Prüfen ob alle Spalten vorhanden sind.
                If Not dbTable.ColumnExists(ConnectionString, Tabelle) Then
                    ' Fehlende Spalte(n) anfügen.
                    If Not dbTable.AddColumn(ConnectionString, Tabelle) Then
                        ' False here means the table exists but adding the column failed;
                        ' UpdateBankAccountTable turns this into an exception.
                        Return False
                    End If
                End If

                Return True

            Catch ex As Exception
                Throw ex

            End Try
        End Function

        ''' <summary>
        ''' Works like AddColumn in reverse: it removes the described columns only when ColumnExists
        ''' reports them present, and throws if the table itself is missing.
        ''' </summary>
        Private Function DeleteColumn(ByVal ConnectionString As String, ByVal Tabelle As ITable.Table) As Boolean
            Try
                Dim dbTable As ITable = New Table()
                Dim dbInformation As New Database.DatabaseInformation


                ' Parameter prüfen.
                If Not dbInformation.TableExists(ConnectionString, Tabelle.Name) Then
                    Throw New Exception("Tabelle " & Tabelle.Name & " nicht vorhanden! Function[CheckDatabase]")
                End If

                ' Prüfen ob alle Spalten vorhanden sind.
                If dbTable.ColumnExists(ConnectionString, Tabelle) Then
                    ' Überschüssige Spalten entfernen.
                    If Not dbTable.DeleteColumn(ConnectionString, Tabelle) Then
                        ' False here means the table exists but removing the columns failed; when
                        ' the columns are already absent, the method returns True without touching
                        ' the table.
                        Return False
                    End If
                End If

                Return True

            Catch ex As Exception
                Throw ex

            End Try
        End Function

#End Region

    End Class

End Namespace
