''' <summary>
''' Klasse für das Vorbereiten von Tabellenoperationen
''' </summary>
Public Class Table
    Implements Contracts.Database.ITable

    ''' <summary>
    ''' Die Methode, Anlegen der Tabelle
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellenstruktur</param>
    Function CreateTable(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean Implements Contracts.Database.ITable.CreateTable
        ' Each call builds a new helper object, so this class keeps no state between calls and
        ' one instance can serve any number of connection strings.
        Try
            Dim create As New TabelleAnlegen
            Return create.CreateTable(ConnectionString, Table)
        Catch ex As Exception
            ' The exception is rethrown as caught, without adding a second operation name to
            ' its message.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode, die prüft ob die Tabelle schon vorhanden ist
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellenstruktur</param>
    Function TableExists(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean Implements Contracts.Database.ITable.TableExists
        Try
            Dim exists As New TabellePrüfen
            ' A table counts as present when its name matches regardless of case, so asking
            ' for "kunden" finds "Kunden".
            Return exists.TableExists(ConnectionString, Table)
        Catch ex As Exception
            ' The helper has already added "Function: [TableExists]" to the message, so the
            ' caller can see which operation failed.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum Löschen einer Tabelle
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabelle mit Namen</param>
    Function DeleteTable(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean Implements Contracts.Database.ITable.DeleteTable
        Try
            Dim obj As New TabelleBearbeiten
            Return obj.DeleteTable(ConnectionString, Table)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum einfügen von Zeilen in die Tabelle
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellenstruktur</param>
    ''' <param name="Values">Die Werte als Datatable</param>
    Function InsertLine(ConnectionString As String, Table As Contracts.Database.ITable.Table, Values As System.Data.DataTable) As Boolean Implements Contracts.Database.ITable.InsertLine
        Try
            Dim obj As New TabelleBearbeiten
            Return obj.InsertLine(ConnectionString, Table, Values)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum abfragen der Daten einer bestehende Tabelle
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellenstruktur</param>
    Public Function ReadTable(ConnectionString As String, Table As Contracts.Database.ITable.Table) As System.Data.DataSet Implements Contracts.Database.ITable.ReadTable
        Try
            Dim obj As New TabelleLesen
            ' The returned set holds one table under the name Table.Name, so callers can read
            ' it as ds.Tables(Table.Name).
            Return obj.ReadTable(ConnectionString, Table)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum ausführen einer Abfrage
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Query">Der gewünschte Select-Befehl</param>
    Public Function ReadTable(ConnectionString As String, Query As String) As System.Data.DataSet Implements Contracts.Database.ITable.ReadTable
        Try
            Dim obj As New TabelleLesen
            ' The query text is run exactly as given. The result carries the adapter's default
            ' table name rather than a name taken from the query.
            Return obj.ReadTable(ConnectionString, Query)
        Catch ex As Exception
            ' Both ReadTable overloads tag their errors "Function: [ReadTable]", so the
            ' message alone does not show which overload failed.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum hinzufügen einer Spalte
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellene</param>
    Function AddColumn(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean Implements Contracts.Database.ITable.AddColumn
        Try
            Dim obj As New TabelleBearbeiten
            Return obj.AddColumn(ConnectionString, Table)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum prüfen ob eine Spalte schon vorhanden ist
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellenstruktur</param>
    Function ColumnExists(ConnectionString As String, Table As Contracts.Database.ITable.Table) As Boolean Implements Contracts.Database.ITable.ColumnExists
        Try
            Dim obj As New TabellePrüfen
            ' This is True only when every column listed in Table.Spalten exists. An empty
            ' list gives True, provided the table itself can be queried.
            Return obj.ColumnExists(ConnectionString, Table)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum aktualisieren einer Spalte
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellene</param>
    ''' <param name="Values">Die neuen Werte</param>
    Function UpdateLine(ConnectionString As String, Table As Contracts.Database.ITable.Table, Values As List(Of Contracts.Database.ITable.UpdateValues)) As Boolean Implements Contracts.Database.ITable.UpdateLine
        Try
            Dim obj As New TabelleBearbeiten
            Return obj.UpdateLine(ConnectionString, Table, Values)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Die Methode zum löschen einer Zeile mit einem Where 
    ''' </summary>
    ''' <param name="ConnectionString">Die Verbindungszeichenfolge</param>
    ''' <param name="Table">Die Tabellene</param>
    ''' <param name="Where">Die Where-Abfrage</param>
    Function DeleteLine(ConnectionString As String, Table As Contracts.Database.ITable.Table, Where As String) As Boolean Implements Contracts.Database.ITable.DeleteLine
        Try
            Dim obj As New TabelleBearbeiten
            Return obj.DeleteLine(ConnectionString, Table, Where)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
