' Brings a database up to the 5.1.2 layout by adding a logical IsOpenEnd column, defaulting to
' False, to laufende_Einnahmen and laufende_Kosten only. It then writes False into every existing
' row of both tables and leaves the year tables untouched. A missing table throws from
' SpaltenUpdate, and UpdateDatabase rethrows with the version tag appended and the original as
' inner exception.
Imports Finanzmanager.Contracts.Database
Imports DSU.Database

Namespace Finanzmanager.DSU.Version
    Public Class Version_5_1_2
        Public Function UpdateDatabase(ByVal ConnectionString As String) As Boolean
            Try
                'Check Tabellen + Spalten
                If Not UpdateTabellen(ConnectionString) Then Return False
                Return True
            Catch ex As Exception
                Throw New Exception(ex.Message & vbNewLine & "Function: [UpdateDatabase V5.1.2]", ex)
            End Try
        End Function

        Private Function UpdateTabellen(ByVal ConnectionString As String) As Boolean
            Try
                'Spalten.. die in jeder Tabelle zu finden sind (Übersicht + Liste/Liste)
                Dim NeueSpalten As New List(Of Contracts.Database.ITable.Table.Column)
                ' Both tables share this one-entry column list, so SpaltenUpdate checks and adds
                ' just IsOpenEnd.
                NeueSpalten.Add(New Contracts.Database.ITable.Table.Column With {.Name = "IsOpenEnd", .Typ = "Logical Default False"})

                Dim T = New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen", _
                               .Spalten = NeueSpalten}
                ' If laufende_Einnahmen is missing, the exception stops the update before
                ' laufende_Kosten is checked.
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                T = New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten", _
                .Spalten = NeueSpalten}
                If Not SpaltenUpdate(ConnectionString, T) Then Return False

                Dim UpdateContentOwn As New List(Of Contracts.Database.ITable.UpdateValues.Values)
                ' NewValue is the Boolean False rather than text, to suit the logical column type.
                UpdateContentOwn.Add(New Contracts.Database.ITable.UpdateValues.Values With { _
                                                       .Column = "IsOpenEnd", _
                                                       .NewValue = False})

                Dim ValueUpdateOwn As New List(Of Contracts.Database.ITable.UpdateValues)
                ' The Where text matches every row with an ID, so rows that predate the column
                ' also end up False.
                ValueUpdateOwn.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "Where ID is not null", _
                                                                                   .Content = UpdateContentOwn})

                Dim tblN As Contracts.Database.ITable = New Global.Database.Table

                'Update Laufende Einnahmen / Ausgaben
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Einnahmen"}, ValueUpdateOwn) Then Return False
                ' The two tables are updated in order, and a False from the first skips the
                ' second.
                If Not tblN.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "laufende_Kosten"}, ValueUpdateOwn) Then Return False

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Throws when the table is missing and adds the column only when ColumnExists reports it
        ''' absent. It returns False only when AddColumn fails.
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
    End Class
End Namespace
