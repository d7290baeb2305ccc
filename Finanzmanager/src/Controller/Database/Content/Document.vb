' Reads and writes document categories in DokKategorien and document records with byte data in
' Dateien through an injected ITable, mapping rows to Model.Category and Model.Document. The two
' read methods substitute defaults for DBNull columns, drop rows whose ID is not positive and
' rethrow errors unchanged. Insert, update and delete instead show the message, pass the exception
' to Application.GlobalExceptionHandler and return False. Update and delete address a single row
' through an "ID=" filter built from the model's ID. Deleting a category walks its Children
' through GetCategoryIDs and removes each category's files before the category row.
Namespace Finanzmanager.Controller.Database.Content
  Public Class Document
    ''' <summary>
    ''' Every method uses this table manager together with the connection string passed per call.
    ''' </summary>
    Sub New(ByVal TableManagement As Contracts.Database.ITable)
      TableManager = TableManagement
    End Sub

    Private Property TableManager() As Contracts.Database.ITable

#Region "Category"

    Public Function GetAllCategories(ByVal ConnectionString As String) As List(Of Model.Category)
      Try
        Dim Result As New List(Of Model.Category)
        Dim readSet = TableManager.ReadTable(ConnectionString, "Select * From DokKategorien")
        ' Tables.Count is converted to Boolean, so a DataSet with zero tables skips the loop and
        ' an empty list is returned; only the first table is read.
        If Not IsNothing(readSet) AndAlso
           readSet.Tables.Count Then

          For Each documentRow As DataRow In readSet.Tables.Item(0).Rows
            Dim _item = New Model.Category
            With _item
              ' DBNull becomes 0 for ID and ParentID and an empty string for Name, unlike
              ' Categories.GetAll, which uses -1 for a missing ParentID and throws on a missing ID
              ' or Name.
              .ID = If(documentRow.Item("ID").GetType.Equals(GetType(System.DBNull)), 0, CInt(documentRow.Item("ID")))
              .Name = If(documentRow.Item("Name").GetType.Equals(GetType(System.DBNull)), String.Empty, CStr(documentRow.Item("Name")))
              .ParentID = If(documentRow.Item("ParentID").GetType.Equals(GetType(System.DBNull)), 0, CInt(documentRow.Item("ParentID")))
            End With

            ' Rows with a DBNull or non-positive ID are dropped, so every returned category has an
            ' ID above 0.
            If _item.ID > 0 Then
              Result.Add(_item)
            End If
          Next
        End If
        Return Result
      Catch ex As Exception
        Throw
      End Try
    End Function

#End Region

#Region "Document"

    Public Function GetAllDocuments(ByVal ConnectionString As String) As List(Of Model.Document)
      Try
        Dim Result As New List(Of Model.Document)
        Dim readSet = TableManager.ReadTable(ConnectionString, "Select * From Dateien")
        If Not IsNothing(readSet) AndAlso
           readSet.Tables.Count Then

          For Each documentRow As DataRow In readSet.Tables.Item(0).Rows
            Dim _item = New Model.Document
            With _item
              .ID = If(documentRow.Item("ID").GetType.Equals(GetType(System.DBNull)), 0, CInt(documentRow.Item("ID")))
              .Name = If(documentRow.Item("Name").GetType.Equals(GetType(System.DBNull)), String.Empty, CStr(documentRow.Item("Name")))
              .Dateiname = If(documentRow.Item("Dateiname").GetType.Equals(GetType(System.DBNull)), String.Empty, CStr(documentRow.Item("Dateiname")))
              .Dateityp = If(documentRow.Item("Dateityp").GetType.Equals(GetType(System.DBNull)), String.Empty, CStr(documentRow.Item("Dateityp")))
              ' Daten stays Nothing when the column is null; otherwise the value must already be a
              ' Byte array for the CType cast to succeed.
              .Daten = If(documentRow.Item("Daten").GetType.Equals(GetType(System.DBNull)), Nothing, CType(documentRow.Item("Daten"), Byte()))
              ' A missing Erstellt becomes the current time at the moment of reading, so two reads
              ' of the same row can give different values.
              .Erstellt = If(documentRow.Item("Erstellt").GetType.Equals(GetType(System.DBNull)), Now, CDate(documentRow.Item("Erstellt")))
              .KategorieID = If(documentRow.Item("KategorieID").GetType.Equals(GetType(System.DBNull)), 0, CInt(documentRow.Item("KategorieID")))
              ' The Length column is read into the property spelled Lenght.
              .Lenght = If(documentRow.Item("Length").GetType.Equals(GetType(System.DBNull)), 0, CLng(documentRow.Item("Length")))
              .Notiz = If(documentRow.Item("Notiz").GetType.Equals(GetType(System.DBNull)), String.Empty, CStr(documentRow.Item("Notiz")))
            End With

            If _item.ID > 0 Then
              Result.Add(_item)
            End If
          Next
        End If
        Return Result
      Catch ex As Exception
        Throw
      End Try
    End Function

#Region "New"

    ''' <summary>
    ''' Returns True without touching the database when Value is Nothing. CreatedID is handed ByRef
    ''' to InsertLine, so the caller receives whatever InsertLine assigns to it.
    ''' </summary>
    Public Function InsertInto(ByVal ConnectionString As String,
                               ByVal Value As Model.Category,
                               Optional ByRef CreatedID As Integer = 0) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        Dim _dataTable = New DataTable
        Dim _newRow = _dataTable.NewRow()

        ' The ParentID column exists only for a non-zero ParentID. Example: ParentID 0 inserts
        ' Name alone; ParentID 5 also inserts ParentID as the string "5".
        If Not Value.ParentID = 0 Then
          _dataTable.Columns.Add("ParentID")
          _newRow("ParentID") = CStr(Value.ParentID)
        End If
        _dataTable.Columns.Add("Name")
        _newRow("Name") = Value.Name
        _dataTable.Rows.Add(_newRow)

        If _dataTable.Rows.Count > 0 Then
          TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "DokKategorien"}, _dataTable, CreatedID)
        End If
        Return True
      Catch ex As Exception
        ' On any failure the message is shown, the global handler receives the exception and False
        ' is returned, so callers have to check the result rather than catch.
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

    Public Function InsertInto(ByVal ConnectionString As String,
                               ByVal Value As Model.Document,
                               Optional ByRef CreatedID As Integer = 0) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        Dim _dataTable = New DataTable
        Dim _newRow = _dataTable.NewRow()

        ' Columns carry explicit types: Daten a Byte array, Erstellt a DateTime, Length a Long and
        ' KategorieID a String.
        _dataTable.Columns.Add("Name", GetType(String))
        _dataTable.Columns.Add("Dateiname", GetType(String))
        _dataTable.Columns.Add("Dateityp", GetType(String))
        _dataTable.Columns.Add("Daten", GetType(Byte()))
        _dataTable.Columns.Add("Erstellt", GetType(DateTime))
        _dataTable.Columns.Add("KategorieID", GetType(String))
        _dataTable.Columns.Add("Length", GetType(Long))
        _dataTable.Columns.Add("Notiz", GetType(String))

        With Value
        ' ID is not part of the row; all other model properties are copied one to one, Lenght into
        ' the Length column.
        _newRow("Name") = .Name
        _newRow("Dateiname") = .Dateiname
        _newRow("Dateityp") = .Dateityp
        _newRow("Daten") = .Daten
        _newRow("Erstellt") = .Erstellt
        _newRow("KategorieID") = .KategorieID
        _newRow("Length") = .Lenght
        _newRow("Notiz") = .Notiz
        End With

        _dataTable.Rows.Add(_newRow)

        If _dataTable.Rows.Count > 0 Then
          TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}, _dataTable, CreatedID)
        End If
        Return True
      Catch ex As Exception
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Writes Name and ParentID to the DokKategorien row whose ID equals Value.ID and returns
    ''' UpdateLine's result. Example: ID 12 gives the filter ID=12. Unlike InsertInto, a ParentID of
    ''' 0 is written as 0 rather than left out.
    ''' </summary>
    Public Function Update(ByVal ConnectionString As String,
                           ByVal Value As Model.Category) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        Dim UpdateValues = New List(Of Contracts.Database.ITable.UpdateValues.Values)
        UpdateValues.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Name", .NewValue = Value.Name})
        UpdateValues.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "ParentID", .NewValue = Value.ParentID})

        Dim Sourc = New List(Of Contracts.Database.ITable.UpdateValues)
        Sourc.Add(New Contracts.Database.ITable.UpdateValues With {
          .Where = "ID=" & Value.ID,
          .Content = UpdateValues
        })

        Return TableManager.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "DokKategorien"}, Sourc)
      Catch ex As Exception
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Erstellt and ID are not in the column list, so the creation time stored at insert is kept on
    ''' update.
    ''' </summary>
    Public Function Update(ByVal ConnectionString As String,
                            ByVal Value As Model.Document) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        Dim UpdateValues = New List(Of Contracts.Database.ITable.UpdateValues.Values)
        With UpdateValues
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Name", .NewValue = Value.Name})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Dateiname", .NewValue = Value.Dateiname})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Dateityp", .NewValue = Value.Dateityp})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Daten", .NewValue = Value.Daten})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Notiz", .NewValue = Value.Notiz})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "KategorieID", .NewValue = Value.KategorieID})
        .Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Length", .NewValue = Value.Lenght})
        End With

        Dim Sourc = New List(Of Contracts.Database.ITable.UpdateValues)
        Sourc.Add(New Contracts.Database.ITable.UpdateValues With {
          .Where = "ID=" & Value.ID,
          .Content = UpdateValues
        })

        Return TableManager.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}, Sourc)
      Catch ex As Exception
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Each ID from GetCategoryIDs is handled in turn: first the Dateien rows with that
    ''' KategorieID, then the DokKategorien row itself, so files go before their category. The
    ''' KategorieID filter quotes the ID as text, while the ID filter does not. DeleteLine results
    ''' are not checked; True is returned once the loop ends without throwing.
    ''' </summary>
    Public Function Delete(ByVal ConnectionString As String,
                           ByVal Value As Model.Category) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        For Each _id In GetCategoryIDs(Value)
          TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}, "KategorieID='" & _id & "'")
          TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "DokKategorien"}, "ID=" & _id)
        Next

        Return True
      Catch ex As Exception
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

    Public Function Delete(ByVal ConnectionString As String,
                           ByVal Value As Model.Document) As Boolean
      Try
        If IsNothing(Value) Then
          Return True
        End If

        ' Only the Dateien row with this ID is removed; its category stays.
        TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Dateien"}, "ID=" & Value.ID)
        Return True
      Catch ex As Exception
        MsgBox(ex.Message)
        Application.GlobalExceptionHandler(ex)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Collects Value.ID and, recursively, every ID below it through Children, which is iterated
    ''' directly and so must not be Nothing. Each child ID is added here and again as the first
    ''' entry of its own recursive result. Example: category 1 with child 2, which has child 3,
    ''' yields 1, 2, 2, 3, 3.
    ''' </summary>
    Private Function GetCategoryIDs(ByVal Value As Model.Category) As List(Of Integer)
      Dim _result As New List(Of Integer)
      _result.Add(Value.ID)
      For Each child In Value.Children
        _result.Add(child.ID)
        _result.AddRange(GetCategoryIDs(child))
      Next
      Return _result
    End Function

#End Region

#End Region

  End Class
End Namespace
