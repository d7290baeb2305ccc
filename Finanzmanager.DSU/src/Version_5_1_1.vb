' Brings a database up to the 5.1.1 layout. UpdateTabellen adds a DokumentID column to every year
' table and to laufende_Einnahmen and laufende_Kosten, then writes "0" into it on all their rows,
' checking before adding each column. ChangeColumnType then switches the Dateityp column of the
' Dateien table to Memo. Either step returning False stops the update, and exceptions reach the
' caller with the version tag added.
Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.DSU.Database

Namespace Finanzmanager.DSU.Version
    Public Class Version_5_1_1
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            Try
                'Check Tabellen + Spalten
                If Not UpdateTabellen(ConnectionString) Then Return False

                ' Runs only after the column pass succeeds; it touches the Dateien table alone.
                If Not ChangeColumnType(ConnectionString) Then Return False

                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.1.1]", ex)
            End Try
        End Function

        Private Function UpdateTabellen(ByVal ConnectionString As String) As Boolean
            Try
                'Spalten.. die in jeder Tabelle zu finden sind (Übersicht + Liste/Liste)
                Dim NeueSpalten As New List(Of Contracts.Database.ITable.Table.Column)
                ' This column goes onto the year tables and the two laufende tables only; Vorlagen
                ' does not get it.
                NeueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "DokumentID", .Typ = "VarChar(10) Default 0"})

                'Check Jahrestabellen
                Dim DBI As New DatabaseInformation
                For Each tbl In DBI.GetYearTables(ConnectionString)
                    tbl.Spalten = NeueSpalten

                    ' A missing fixed table throws in SpaltenUpdate, while a failed AddColumn
                    ' returns False and skips the rest.
                    If Not SpaltenUpdate(ConnectionString, tbl) Then Return False
                Next

                Dim T = New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen",
                               .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                T = New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten",
                .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                'Update Rest
                Dim UpdateContentOwn As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                UpdateContentOwn.Add(New Contracts.Database.ITable.UpdateValues.Values With {
                                                       .Column = "DokumentID",
                                                       .NewValue = "0"})

                Dim ValueUpdateOwn As New List(Of Contracts.Database.ITable.UpdateValues)
                ' Every row with an ID gets DokumentID "0", including rows that existed before the
                ' column was added.
                ValueUpdateOwn.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "Where ID is not null",
                                                                                   .Content = UpdateContentOwn})

                Dim tblN As Contracts.Database.ITable = New Finanzmanager.Database.Table

                'Update Jahrestabellen
                For Each tbl In DBI.GetYearTables(ConnectionString)
                    ' A False from any table stops the pass, and tables already updated stay as
                    ' they are.
                    If Not tblN.UpdateLine(ConnectionString, tbl, ValueUpdateOwn) Then Return False
                Next

                'Update Laufende Einnahmen / Ausgaben
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"}, ValueUpdateOwn) Then Return False
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"}, ValueUpdateOwn) Then Return False

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Throws when the table is missing and adds the listed column only when ColumnExists
        ''' reports it absent. False means AddColumn failed.
        ''' </summary>
        Private Function SpaltenUpdate(ByVal ConnectionString As String, ByVal Tabelle As Contracts.Database.ITable.Table) As Boolean
            Try
                Dim T As Contracts.Database.ITable = New Finanzmanager.Database.Table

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
        ''' A database without a Dateien table counts as success, since there is no column to
        ''' change.
        ''' </summary>
        Private Function ChangeColumnType(ByVal ConnectionString As String) As Boolean
            Try
                Dim T As Contracts.Database.ITable = New Finanzmanager.Database.Table
                If Not T.TableExists(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}) Then Return True
                ' Otherwise the result is whatever ChangeColumnType reports for Dateityp.
                Return T.ChangeColumnType(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}, New Contracts.Database.ITable.Table.Column With {.Name = "Dateityp", .Typ = "Memo"})
            Catch ex As Exception
                Throw ex
            End Try
        End Function
    End Class
End Namespace
