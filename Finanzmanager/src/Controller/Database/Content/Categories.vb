' Reads and writes rows of the Kategorien table through an injected ITable, converting between
' DataRows or DataTables and Model.Category objects. Each public method catches any exception,
' shows its message in a message box and then rethrows it wrapped by CreateNewException with the
' method name, so callers get both the dialog and an exception. Update builds its columns through
' the private CategoryToUpdateValues helper, while InsertInto fills a one-row DataTable itself.
Namespace Finanzmanager.Controller.Database.Content
  Public Class Categories
    ''' <summary>
    ''' The table manager is fixed at construction, but the connection string is passed on every
    ''' call, so one instance can work against different databases.
    ''' </summary>
    Sub New(ByVal TableManagement As Contracts.Database.ITable)
      TableManager = TableManagement
    End Sub

    Private Property TableManager As Contracts.Database.ITable

    Public Function GetAll(ByVal ConnectionString As String) As List(Of Model.Category)
      Dim Result As New List(Of Model.Category)
      Try
        Dim Statement = "Select * From Kategorien"
        ' Only the first table of the returned DataSet is read; a Nothing result leaves the list
        ' empty instead of failing.
        Dim readSet = TableManager.ReadTable(ConnectionString, Statement)

        If Not IsNothing(readSet) Then
          Dim Table = readSet.Tables.Item(0)
          ' ID and Name are converted directly, so a DBNull in either of them throws and lands in
          ' the catch; only ParentID accepts DBNull, which becomes -1.
          For Each _row As DataRow In Table.Rows
            Result.Add(New Model.Category With {
                       .ID = CInt(_row("ID")),
                       .Name = CStr(_row("Name")),
                       .ParentID = If(_row("ParentID").GetType().Equals(GetType(DBNull)),
                                      -1,
                                      CInt(_row("ParentID")))})
          Next
        End If
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        ' Because the exception is rethrown, Result is never returned on failure.
        Throw Classes.Functions.Common.CreateNewException("Function [GetAll]", ex)
      End Try
      Return Result
    End Function

    ''' <summary>
    ''' Where goes unchanged to UpdateLine as the row filter. CategoryToUpdateValues is called
    ''' without SetIDToValues, so only Name and ParentID are written. The result is whatever
    ''' UpdateLine returns.
    ''' </summary>
    Public Function Update(ByVal ConnectionString As String, _
                           ByVal NewValue As Model.Category, _
                           ByVal Where As String) As Boolean
      Try
        Dim _updateValues = New List(Of Contracts.Publictypes.Database.UpdateValue)
        Dim content = CategoryToUpdateValues(NewValue)
        content.Where = Where
        _updateValues.Add(content)
        Return TableManager.UpdateLine(ConnectionString, New Contracts.Publictypes.Database.Table With {.Name = "Kategorien"}, _updateValues)
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Throw Classes.Functions.Common.CreateNewException("Function [Update]", ex)
      End Try
    End Function

    ''' <summary>
    ''' Where goes unchanged to DeleteLine and alone decides which Kategorien rows are removed; rows
    ''' whose ParentID points at a removed row are not touched here.
    ''' </summary>
    Public Function Delete(ByVal ConnectionString As String, ByVal Where As String) As Boolean
      Try
        Return TableManager.DeleteLine(ConnectionString, New Contracts.Publictypes.Database.Table With {.Name = "Kategorien"}, Where)
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Throw Classes.Functions.Common.CreateNewException("Function [Delete]", ex)
      End Try
    End Function

    Public Function InsertInto(ByVal ConnectionString As String, ByVal NewItem As Model.Category) As Boolean
      Try
        Dim _dataTable = New DataTable

        ' Only Name and ParentID are supplied, so ID is not set by this method.
        _dataTable.Columns.Add(New DataColumn With {.ColumnName = "Name"})
        _dataTable.Columns.Add(New DataColumn With {.ColumnName = "ParentID"})

        Dim _newRow As DataRow = _dataTable.NewRow()
        _newRow("Name") = NewItem.Name
        ' A ParentID of 0 or less is stored as null, so GetAll reads it back as -1.
        _newRow("ParentID") = If(NewItem.ParentID > 0,
                                 CObj(NewItem.ParentID),
                                 DBNull.Value)
        _dataTable.Rows.Add(_newRow)

        TableManager.InsertLine(ConnectionString, New Contracts.Publictypes.Database.Table With {.Name = "Kategorien"}, _dataTable)
        ' True is returned once InsertLine completes without throwing.
        Return True
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Throw Classes.Functions.Common.CreateNewException("Function [InsertInto]", ex)
      End Try
    End Function

#Region "Classes"

    ''' <summary>
    ''' Builds one UpdateValue holding Name and ParentID, preceded by ID when SetIDToValues is True,
    ''' and leaves Where for the caller to set. Example: ID 7, Name "Miete", ParentID 0 gives
    ''' Name="Miete" and ParentID=DBNull, with ID left out by default.
    ''' </summary>
    Private Function CategoryToUpdateValues(ByVal Values As Model.Category, _
                                            Optional ByVal SetIDToValues As Boolean = False) As Contracts.Publictypes.Database.UpdateValue
      Try
        Dim Result As New Contracts.Publictypes.Database.UpdateValue

        If SetIDToValues Then
          Result.Content.Add(New Contracts.Publictypes.Database.UpdateValue.Value With {.Column = "ID", .NewValue = Values.ID})
        End If

        Result.Content.Add(New Contracts.Publictypes.Database.UpdateValue.Value With {.Column = "Name", .NewValue = Values.Name})
        ' As in InsertInto, a ParentID of 0 or less is stored as null.
        Result.Content.Add(New Contracts.Publictypes.Database.UpdateValue.Value With {.Column = "ParentID", .NewValue = If(Values.ParentID > 0, CObj(Values.ParentID), DBNull.Value)})

        Return Result
      Catch ex As Exception
        ' Errors pass unchanged to the public caller, which shows and wraps them.
        Throw
      End Try
    End Function

#End Region

  End Class
End Namespace
