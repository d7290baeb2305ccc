' Reads and changes rows of the Dateien table, where each stored file belongs to a category kept
' in ParentNode and is further identified by ChildNode. Every method builds a query, a where
' condition or a DataTable and hands it, with the caller's connection string, to the ITable
' instance given to the constructor. GetParentNodes lists the distinct categories, GetRecords and
' GetRecord read summaries or a full row, and the insert, update and delete methods write back.
' Read methods pass errors up to the caller, while write methods show the message, forward it to
' Application.GlobalExceptionHandler and report failure as False.
Namespace Finanzmanager.Datenbank.Content
Public Class Document

#Region "Private Variable"
    ''' <summary>
    ''' Set once by the constructor and used by every method for all database access.
    ''' </summary>
    Private Property TableManager As Global.Contracts.Database.ITable
#End Region

#Region "Public Methoden"
    ''' <summary>
    ''' Returns each distinct ParentNode value once, in the order the rows come back; an empty
    ''' collection results when the read returns Nothing or no tables.
    ''' </summary>
    Public Function GetParentNodes(ConnectionString As String) As ObjectModel.ObservableCollection(Of String)
        Try
            Dim lObservableCollection As New ObjectModel.ObservableCollection(Of String)
            Dim lDataSet As DataSet = TableManager.ReadTable(ConnectionString, "Select ParentNode From Dateien")
            If Not IsNothing(lDataSet) Then
                If lDataSet.Tables.Count <> 0 Then
                    For Each lRow As DataRow In lDataSet.Tables(0).Rows
                        ' Rows without a category are skipped, so NULL never appears in the list.
                        If lRow("ParentNode").GetType.Equals(GetType(System.DBNull)) Then
                            Continue For
                        Else
                            ' Duplicates are filtered with the StringListIgnoreCase comparer, so
                            ' only the first value it treats as equal is kept.
                            If (lObservableCollection.Contains(lRow("ParentNode").ToString, New Special.Comparer.StringListIgnoreCase)) Then
                                Continue For
                            Else
                                lObservableCollection.Add(lRow("ParentNode"))
                            End If
                        End If
                    Next
                End If
            End If
            Return lObservableCollection
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <param name="Categories">parentcodes which we search for</param>
    Public Function GetRecords(ConnectionString As String, Categories As List(Of String)) As List(Of Hashtable)
        Try
            Dim lList As New List(Of Hashtable)
            For Each lKategorie As String In Categories
                ' Single quotes are doubled so a name such as O'Neil becomes the literal 'O''Neil'
                ' and stays inside the quoted value.
                Dim lCommand As String = "Select * From Dateien Where ParentNode='" & Replace(lKategorie, "'", "''") & "'"
                Dim lDataSet As DataSet = TableManager.ReadTable(ConnectionString, lCommand)
                If Not IsNothing(lDataSet) Then
                    If lDataSet.Tables.Count <> 0 Then
                        For Each lRow As DataRow In lDataSet.Tables(0).Rows
                            Dim lHashtable As New Hashtable
                            With lHashtable
                                .Add("ID", CInt(lRow("ID")))
                                .Add("ChildNode", CStr(lRow("ChildNode")))
                                .Add("Dateityp", lRow("Dateityp"))
                                ' Kategorie holds the category string that was searched for, not a
                                ' value read from the row.
                                .Add("Kategorie", lKategorie)
                            End With
                            lList.Add(lHashtable)
                        Next
                    End If
                End If
            Next
            Return lList
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds a table of every column of the row with this ID, mapping NULL to a default (0, empty
    ''' string, Nothing or Date.MinValue); when no row matches, the table is empty.
    ''' </summary>
    Public Function GetRecord(ConnectionString As String, ID As Integer) As Hashtable
        Try
            Dim lCommand As String = "Select * From Dateien Where ID=" & ID.ToString
            Dim lDataSet As DataSet = TableManager.ReadTable(ConnectionString, lCommand)
            Dim lHashtable As New Hashtable
            If Not IsNothing(lDataSet) Then
                If lDataSet.Tables.Count <> 0 Then
                    ' Expects at most one row, since a second row would call Add with keys that
                    ' already exist and raise an exception.
                    For Each lRow As DataRow In lDataSet.Tables(0).Rows
                        With lHashtable
                            .Add("ID", If(lRow("ID").GetType.Equals(GetType(System.DBNull)), 0, CInt(lRow("ID"))))
                            .Add("Dateityp", If(lRow("Dateityp").GetType.Equals(GetType(System.DBNull)), "", CStr(lRow("Dateityp"))))
                            .Add("Daten", If(lRow("Daten").GetType.Equals(GetType(System.DBNull)), Nothing, lRow("Daten")))
                            ' A non-NULL Length is stored as the raw database value, without
                            ' conversion.
                            .Add("Length", If(lRow("Length").GetType.Equals(GetType(System.DBNull)), 0, lRow("Length")))
                            .Add("Dateiname", If(lRow("Dateiname").GetType.Equals(GetType(System.DBNull)), "", CStr(lRow("Dateiname"))))
                            .Add("Notiz", If(lRow("Notiz").GetType.Equals(GetType(System.DBNull)), "", CStr(lRow("Notiz"))))
                            .Add("Erstellt", If(lRow("Erstellt").GetType.Equals(GetType(System.DBNull)), Date.MinValue, CDate(lRow("Erstellt"))))
                            .Add("ParentNode", If(lRow("ParentNode").GetType.Equals(GetType(System.DBNull)), "", CStr(lRow("ParentNode"))))
                            .Add("ChildNode", If(lRow("ChildNode").GetType.Equals(GetType(System.DBNull)), "", CStr(lRow("ChildNode"))))
                        End With
                    Next
                End If
            End If
            Return lHashtable
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Writes one new file row; a Nothing value or a table with no rows returns True without
    ''' touching the database.
    ''' </summary>
    Public Function InsertInto(ConnectionString As String, Value As Hashtable) As Boolean
        Try
            If IsNothing(Value) Then Return True
            ' The keys of the hashtable are expected to become the columns written to Dateien.
            Dim lDatatable As DataTable = Funktionen.Converter.HashTableToDataTable(Value)
            If lDatatable.Rows.Count <= 0 Then Return True
            TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Dateien"}, lDatatable)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves every file from one category to another by setting ParentNode to NewValue on each row
    ''' whose ParentNode equals OldValue.
    ''' </summary>
    Public Function UpdateCategory(ConnectionString As String, OldValue As String, NewValue As String) As Boolean
        Try
            ' Both names are required; an empty one goes to the error path and the method returns
            ' False.
            If String.IsNullOrEmpty(OldValue) Then Throw New Exception("[OldValue] is Empty!")
            If String.IsNullOrEmpty(NewValue) Then Throw New Exception("[NewValue] is Empty!")

            Dim lListValues As New List(Of Global.Contracts.Database.ITable.UpdateValues.Values)
            lListValues.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "ParentNode", .NewValue = NewValue})

            Dim lListUpdate As New List(Of Global.Contracts.Database.ITable.UpdateValues)
            ' For OldValue Miete, the condition becomes ParentNode='Miete'.
            lListUpdate.Add(New Global.Contracts.Database.ITable.UpdateValues With {.Where = "ParentNode='" & Replace(OldValue, "'", "''") & "'", .Content = lListValues})

            Return TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Dateien"}, lListUpdate)
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the row with this ID, writing every key of NewValue as a column name and its value
    ''' as the new content.
    ''' </summary>
    Public Function UpdateItem(ConnectionString As String, NewValue As Hashtable, ID As Integer) As Boolean
        Try
            If IsNothing(NewValue) Then Throw New Exception("[NewValue] is Null!")

            Dim lListValues As New List(Of Global.Contracts.Database.ITable.UpdateValues.Values)
            For Each lKey As String In NewValue.Keys
                ' DateTime values are passed as text produced by CStr, which formats them with the
                ' current culture; all other values are passed unchanged.
                If NewValue(lKey).GetType Is GetType(DateTime) Then
                    lListValues.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = lKey, .NewValue = CStr(NewValue(lKey))})
                Else
                    lListValues.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = lKey, .NewValue = NewValue(lKey)})
                End If
            Next

            Dim lListUpdate As New List(Of Global.Contracts.Database.ITable.UpdateValues)
            ' For ID 7, the condition becomes ID=7.
            lListUpdate.Add(New Global.Contracts.Database.ITable.UpdateValues With {.Where = "ID=" & ID, .Content = lListValues})

            Return TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Dateien"}, lListUpdate)
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single file row with this ID.
    ''' </summary>
    Public Function DeleteItem(ConnectionString As String, ID As Integer) As Boolean
        Try
            ' IDs of zero or below are rejected, so the method shows the message and returns False
            ' without issuing a delete.
            If ID <= 0 Then Throw New Exception("ID lower or equal 0!")
            Return TableManager.DeleteLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Dateien"}, "ID=" & ID)
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every file row whose ParentNode equals Category, which removes the whole category
    ''' from Dateien.
    ''' </summary>
    Public Function DeleteCategory(ConnectionString As String, Category As String) As Boolean
        Try
            If String.IsNullOrEmpty(Category) Then Throw New Exception("No Category pass")
            Return TableManager.DeleteLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Dateien"}, "ParentNode='" & Replace(Category, "'", "''") & "'")
        Catch ex As Exception
            MsgBox(ex.Message)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function
#End Region

#Region "New"
    ''' <summary>
    ''' The given ITable is the only dependency, and every method relies on it being set.
    ''' </summary>
    Public Sub New(ByVal TableManagement As Global.Contracts.Database.ITable)
        TableManager = TableManagement
    End Sub
#End Region

End Class
End Namespace
