' Reads and writes rows of AccountTable through an injected ITable, which receives a connection
' string together with SQL text or table descriptors. Each row stores a category in ParentNode and
' an entry name in ChildNode. The read methods return categories as a distinct list and entries as
' Hashtables keyed by column name. The write methods hand inserts, updates and deletes to ITable.
' Read methods rethrow errors to the caller, while write methods show a message box, pass the
' exception to Application.GlobalExceptionHandler and return False.
Imports Contracts.Database

Namespace Finanzmanager.Datenbank.Content
    Public Class Account


#Region "C'tor"
        Public Sub New(TableManagement As ITable)
            Me.TableManager = TableManagement
        End Sub
#End Region

#Region "Variablen"
        Private Property TableManager As ITable

#End Region

#Region "Methoden"

        ''' <summary>
        ''' Collects category names, skips DBNull values and drops duplicates as judged by the
        ''' StringListIgnoreCase comparer, so the first occurrence is the one kept. An empty
        ''' collection is returned when no DataSet or no table comes back.
        ''' </summary>
        Public Function GetParentNodes(ByVal ConnectionString As String) As ObjectModel.ObservableCollection(Of String)
            Try
                Dim Buffer As New ObjectModel.ObservableCollection(Of String)
                Dim DataSet As DataSet = TableManager.ReadTable(ConnectionString, "Select ParentNode From AccountTable")
                If IsNothing(DataSet) = False Then
                    If DataSet.Tables.Count <> 0 Then
                        For Each ds As DataRow In DataSet.Tables(0).Rows
                            If ds("ParentNode").GetType() = GetType(DBNull) Then
                                Continue For
                            Else
                                If Buffer.Contains(ds("ParentNode").ToString, New Finanzmanager.Special.Comparer.StringListIgnoreCase) = False Then
                                    Buffer.Add(CType(ds("ParentNode"), String))
                                End If
                            End If
                        Next
                    End If
                End If
                Return Buffer
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Runs one query per category and tags every resulting Hashtable with that category under
        ''' Kategorie. Entries from several categories can therefore share one flat list, ordered by
        ''' the input categories.
        ''' </summary>
        Public Function GetRecords(ByVal ConnectionString As String, Categories As List(Of String)) As List(Of Hashtable)
            Try
                Dim Buffer As New List(Of Hashtable)
                For Each Category As String In Categories
                    ' Single quotes are doubled so that a category such as O'Neil becomes O''Neil
                    ' inside the SQL string literal.
                    Dim SQLCommand As String = "Select ID,ChildNode,Icon From AccountTable" & " Where ParentNode='" & Replace(Category, "'", "''") & "'"
                    Dim DataSet As DataSet = TableManager.ReadTable(ConnectionString, SQLCommand)
                    If IsNothing(DataSet) = False Then
                        If DataSet.Tables.Count <> 0 Then
                            For Each Items As DataRow In DataSet.Tables(0).Rows
                                Dim value As Hashtable = New Hashtable
                                With value
                                    .Add("ID", CInt(Items("ID")))
                                    .Add("ChildNode", CStr(Items("ChildNode")))
                                    ' A missing or empty Icon falls back to 22. A non-numeric icon
                                    ' text makes CInt throw, and the Catch rethrows that
                                    ' exception.
                                    .Add("Icon", If(Items("Icon").GetType() = GetType(DBNull) OrElse String.IsNullOrEmpty(CStr(Items("Icon"))), 22, CInt(Items("Icon"))))
                                    .Add("Kategorie", Category)
                                End With
                                Buffer.Add(value)
                            Next
                        End If
                    End If
                Next
                Return Buffer
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty Hashtable when no row matches. Because Add rejects duplicate keys, a
        ''' second row with the same ID would make this method throw.
        ''' </summary>
        Public Function GetRecord(ByVal ConnectionString As String, ID As Integer) As Hashtable
            Try
                Dim SQLCommand As String = "Select * From AccountTable Where ID=" & ID.ToString
                Dim DataSet As DataSet = TableManager.ReadTable(ConnectionString, SQLCommand)
                Dim Buffer As New Hashtable
                If IsNothing(DataSet) = False Then
                    If DataSet.Tables.Count <> 0 Then
                        For Each RowItem As DataRow In DataSet.Tables(0).Rows
                            With Buffer
                                .Add("ID", CInt(RowItem("ID")))
                                .Add("ChildNode", CType(RowItem("ChildNode"), String))
                                ' ParentNode is exposed as Kategorie, the same key GetRecords
                                ' uses, so callers can read both results alike.
                                .Add("Kategorie", CType(RowItem("ParentNode"), String))
                                .Add("Icon", If(RowItem("Icon").GetType() = GetType(DBNull) OrElse String.IsNullOrEmpty(CStr(RowItem("Icon"))), 22, CInt(RowItem("Icon"))))
                                ' CType throws on a DBNull value, so these text columns must hold
                                ' values for the record to be read.
                                .Add("Benutzer", CType(RowItem("Benutzer"), String))
                                .Add("EMail", CType(RowItem("EMail"), String))
                                .Add("Website", CType(RowItem("Website"), String))
                                .Add("Notiz", CType(RowItem("Notiz"), String))
                                .Add("Passwort", CType(RowItem("Passwort"), String))
                            End With
                        Next
                    End If
                End If
                Return Buffer
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The password of the row whose Benutzer is 'Default' is returned through the ByRef
        ''' parameter; True only when a matching row came back.
        ''' </summary>
        Public Function GetMasterPW(ByVal ConnectionString As String, ByRef Passwort As String) As Boolean
            Try
                Dim SQLCommand As String = "Select Passwort From AccountTable" & " Where " & "Benutzer='Default'"
                Dim TableIn As DataSet = TableManager.ReadTable(ConnectionString, SQLCommand)
                If IsNothing(TableIn) = False Then
                    If TableIn.Tables.Count <> 0 AndAlso TableIn.Tables(0).Rows.Count <> 0 Then
                        ' Only the first matching row is used; any further rows are ignored.
                        Passwort = CStr(TableIn.Tables(0).Rows(0)("Passwort"))
                        Return True
                    End If
                End If
                Return False
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function InsertInto(ByVal ConnectionString As String, Value As Hashtable) As Boolean
            Try
                ' Nothing, or a conversion that yields no rows, counts as success without issuing
                ' an insert.
                If IsNothing(Value) Then Return True
                Dim Table As DataTable = Funktionen.Converter.HashTableToDataTable(Value)
                If Table.Rows.Count <= 0 Then Return True
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "AccountTable"}, Table)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Renames a category by rewriting ParentNode on every row whose ParentNode equals
        ''' OldValue. Empty arguments throw into the local Catch, so the caller sees a message box
        ''' and False rather than an exception.
        ''' </summary>
        Public Function UpdateCategory(ByVal ConnectionString As String, ByVal OldValue As String, NewValue As String) As Boolean
            Try
                If String.IsNullOrEmpty(OldValue) Then Throw New Exception("[OldValue] is Empty!")
                If String.IsNullOrEmpty(NewValue) Then Throw New Exception("[NewValue] is Empty!")

                Dim Values As New List(Of Global.Contracts.Database.ITable.UpdateValues.Values)
                Values.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "ParentNode", .NewValue = NewValue})

                Dim Table As New List(Of ITable.UpdateValues)
                Table.Add(New ITable.UpdateValues With {.Where = "ParentNode='" & Replace(OldValue, "'", "''") & "'", .Content = Values})

                Return TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "AccountTable"}, Table)
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each Hashtable key becomes a column name and its value becomes the new content, limited
        ''' to the row with the given ID. For example, a table holding only Notiz = "x" changes just
        ''' the Notiz column of that row.
        ''' </summary>
        Public Function UpdateItem(ByVal ConnectionString As String, NewValue As Hashtable, ID As Integer) As Boolean
            Try
                If IsNothing(NewValue) Then Throw New Exception("[NewValue] is Null!")

                Dim Values As New List(Of Global.Contracts.Database.ITable.UpdateValues.Values)
                For Each Keys As String In NewValue.Keys
                    Values.Add(New ITable.UpdateValues.Values With {.Column = Keys, .NewValue = NewValue(Keys)})
                Next

                Dim Table As New List(Of ITable.UpdateValues)
                Table.Add(New ITable.UpdateValues With {.Where = "ID=" & ID, .Content = Values})
                Return TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "AccountTable"}, Table)
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        Public Function DeleteItem(ByVal ConnectionString As String, ByVal ID As Integer) As Boolean
            Try
                ' IDs of zero or below are rejected before any delete is issued.
                If ID <= 0 Then Throw New Exception("ID lower or equal 0!")
                Return TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = "AccountTable"}, "ID=" & ID)
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes every entry row of the category, not only its name, because each row stores its
        ''' category in ParentNode.
        ''' </summary>
        Public Function DeleteCategory(ByVal ConnectionString As String, ByVal Category As String) As Boolean
            Try
                If String.IsNullOrEmpty(Category) Then Throw New Exception("No Category pass")
                Return TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = "AccountTable"}, "ParentNode='" & Replace(Category, "'", "''") & "'")
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

#End Region


    End Class
End Namespace
