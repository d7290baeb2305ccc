' Checks whether a user has at least one row for a given month in a year table, with Jahr used
' directly as the table name. Single quotes in Monat are doubled before it is quoted into the SQL
' text.
Imports Contracts.Database

Namespace Finanzmanager.Datenbank.Content
Public Class MonatPrüfen


    Private Property TableManager As ITable

    Public Sub New(ByVal TableManagement As ITable)
        TableManager = TableManagement
    End Sub


#Region "Functions"

    ''' <summary>
    ''' Any exception goes to the global handler and yields False, the same answer as "no entry", so
    ''' callers cannot tell the two cases apart.
    ''' </summary>
    Public Function MonatHatEintrag(ByVal ConnectionString As String, ByVal Monat As String, ByVal Jahr As String, ByVal UserId As Integer) As Boolean
        Dim SqlString As String = "Select * From " + Jahr + " Where Monat = '" + Replace(Monat, "'", "''") + "' AND UserID='" + CStr(UserId) + "'"

        Try
            Dim DummaDataSet As DataSet = TableManager.ReadTable(ConnectionString, SqlString)
            Dim DummaTable As DataTable = DummaDataSet.Tables(0)
            If DummaTable.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

#End Region


End Class
End Namespace
