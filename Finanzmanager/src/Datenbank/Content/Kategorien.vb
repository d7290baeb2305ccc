' Reads and writes rows of the Kategorien table and maps them to and from
' PrivateTypes.Class.Category, with Verwendungszweck as Name, UserID as Owner and isGlobal as the
' flag. All database access goes through the ITable instance passed to the constructor. Update and
' Delete take a raw where condition from the caller, and Update builds its column list through
' CategoryToUpdateValues. Every public method shows a warning message on failure, then wraps the
' exception with the function name through Funktionen.Allgemeines.CreateNewException and rethrows
' it, so callers must handle errors themselves.
Namespace Finanzmanager.Datenbank.Content
Public Class Kategorien

#Region "Private Properties"
    ''' <summary>
    ''' Set once by the constructor and shared by every method for database access.
    ''' </summary>
    Private Property TableManager As Global.Contracts.Database.ITable
#End Region

#Region "Public Function"

    ''' <summary>
    ''' load all Categories for user
    ''' </summary>
    ''' <param name="User">only categories for this user</param>
    Public Function GetForUser(ConnectionString As String, User As PrivateTypes.Class.User) As List(Of PrivateTypes.Class.Category)
        Dim ValuesList As New List(Of PrivateTypes.Class.Category)
        Try
            ' The user ID is compared as a quoted text value, so an ID of 5 gives UserID='5'.
            Dim lCommand = "Select * From Kategorien Where UserID='" & User.ID.ToString & "'"
            Dim lDataSet As DataSet = TableManager.ReadTable(ConnectionString, lCommand)
            ' A read that returns Nothing yields an empty list, whereas a DataSet without tables
            ' fails on the next line and ends in the error path.
            If IsNothing(lDataSet) Then Return ValuesList
            Dim lTable As DataTable = lDataSet.Tables(0)
            For Each lRow As DataRow In lTable.Rows
                ' Verwendungszweck holds the category name, and UserId holds the owning user.
                ValuesList.Add(New PrivateTypes.Class.Category With {.ID = CInt(lRow("ID")), .Name = CStr(lRow("Verwendungszweck")), .Owner = CInt(lRow("UserId")), .isGlobal = CBool(lRow("isGlobal"))})
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ' The wrapped exception names this function, so the caller can tell which read failed.
            ex = Funktionen.Allgemeines.CreateNewException("Function [GetForUser]", ex)
            Throw ex
        End Try
        Return ValuesList
    End Function

    ''' <summary>
    ''' load all Categories
    ''' </summary>
    Public Function GetAll(ConnectionString As String) As List(Of PrivateTypes.Class.Category)
        Dim ValuesList As New List(Of PrivateTypes.Class.Category)
        Try
            Dim lCommand = "Select * From Kategorien"
            Dim lDataSet As DataSet = TableManager.ReadTable(ConnectionString, lCommand)
            If IsNothing(lDataSet) Then Return ValuesList
            Dim lTable As DataTable = lDataSet.Tables(0)
            For Each lRow As DataRow In lTable.Rows
                ValuesList.Add(New PrivateTypes.Class.Category With {.ID = CInt(lRow("ID")), .Name = CStr(lRow("Verwendungszweck")), .Owner = CInt(lRow("UserId")), .isGlobal = CBool(lRow("isGlobal"))})
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ex = Funktionen.Allgemeines.CreateNewException("Function [GetAll]", ex)
            Throw ex
        End Try
        Return ValuesList
    End Function

    ''' <summary>
    ''' update category values with different values
    ''' </summary>
    ''' <param name="Where">look if the row is correct</param>
    Public Function Update(ConnectionString As String, NewValue As PrivateTypes.Class.Category, Where As String) As Boolean
        Try
            Dim lListUpdate As New List(Of Global.Contracts.Database.ITable.UpdateValues)
            Dim lValue As Global.Contracts.Database.ITable.UpdateValues = CategoryToUpdateValues(NewValue)
            ' Where is used exactly as given, so the caller must supply a complete condition such
            ' as ID=3.
            lValue.Where = Where
            lListUpdate.Add(lValue)
            Return TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Kategorien"}, lListUpdate)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ex = Funktionen.Allgemeines.CreateNewException("Function [Update]", ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Delete category from database
    ''' </summary>
    ''' <param name="Where">look if the row is correct</param>
    Public Function Delete(ConnectionString As String, Where As String) As Boolean
        Try
            ' Where is passed unchanged, so it alone decides which rows are removed.
            Return TableManager.DeleteLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Kategorien"}, Where)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ex = Funktionen.Allgemeines.CreateNewException("Function [Delete]", ex)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' add new category
    ''' </summary>
    Public Function InsertInto(ConnectionString As String, NewItem As PrivateTypes.Class.Category) As Boolean
        Try
            Dim lTable As New DataTable
            lTable.Columns.Add(New DataColumn With {.ColumnName = "Verwendungszweck"})
            ' Without a DataType this column is of type String, so the numeric owner is stored in
            ' the row as text.
            lTable.Columns.Add(New DataColumn With {.ColumnName = "UserID"})
            lTable.Columns.Add(New DataColumn With {.ColumnName = "isGlobal", .DataType = GetType(Boolean)})
            Dim lRow As DataRow = lTable.NewRow
            lRow("Verwendungszweck") = NewItem.Name
            lRow("UserID") = NewItem.Owner
            lRow("isGlobal") = NewItem.isGlobal
            lTable.Rows.Add(lRow)
            TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Kategorien"}, lTable)
            ' True is returned whenever InsertLine completes without throwing.
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ex = Funktionen.Allgemeines.CreateNewException("Function [InsertInto]", ex)
            Throw ex
        End Try
    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' convert Category-Values to UpdateValues-Values
    ''' </summary>
    Private Function CategoryToUpdateValues(Values As PrivateTypes.Class.Category, Optional SetIDToValues As Boolean = False) As Global.Contracts.Database.ITable.UpdateValues
        Try
            ' Content is filled directly after construction, so a new UpdateValues must already
            ' hold an empty list.
            Dim lUpdateValues As New Global.Contracts.Database.ITable.UpdateValues
            If SetIDToValues Then
                lUpdateValues.Content.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "ID", .NewValue = Values.ID})
            End If
            lUpdateValues.Content.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "Verwendungszweck", .NewValue = Values.Name})
            lUpdateValues.Content.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "UserID", .NewValue = Values.Owner})
            lUpdateValues.Content.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = "isGlobal", .NewValue = Values.isGlobal})
            Return lUpdateValues
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "New"
    ''' <summary>
    ''' The given ITable is stored for use by every method.
    ''' </summary>
    Public Sub New(ByVal TableManagement As Global.Contracts.Database.ITable)
        TableManager = TableManagement
    End Sub
#End Region

End Class
End Namespace
