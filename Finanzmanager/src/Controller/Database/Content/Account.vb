Namespace Finanzmanager.Controller.Database.Content
    Public Class Account
        Sub New(ByVal TableManagement As Contracts.Database.ITable)
            Me.TableManager = TableManagement
        End Sub

        Private Property TableManager As Contracts.Database.ITable

#Region "Insert"
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Value As Model.Account, Optional ByRef CreatedID As Integer = Nothing) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Dim Tb_Obj As New DataTable

                Dim Tb_Row As DataRow = Tb_Obj.NewRow

                Tb_Obj.Columns.Add("Name", GetType(String))
                Tb_Obj.Columns.Add("Benutzer", GetType(String))
                Tb_Obj.Columns.Add("EMail", GetType(String))
                Tb_Obj.Columns.Add("Icon", GetType(Integer))
                Tb_Obj.Columns.Add("KategorieID", GetType(Integer))
                Tb_Obj.Columns.Add("Notiz", GetType(String))
                Tb_Obj.Columns.Add("Passwort", GetType(String))
                Tb_Obj.Columns.Add("Webseite", GetType(String))

                With Value
                    Tb_Row("Name") = .Name
                    Tb_Row("Benutzer") = .Benutzer
                    Tb_Row("EMail") = .EMail
                    Tb_Row("Icon") = .Icon
                    Tb_Row("KategorieID") = .KategorieID
                    Tb_Row("Notiz") = .Notiz
                    Tb_Row("Passwort") = .Passwort
                    Tb_Row("Webseite") = .Webseite
                End With

                Tb_Obj.Rows.Add(Tb_Row)

                If Tb_Obj.Rows.Count <= 0 Then Return True

                If IsNothing(CreatedID) = True Then
                    Me.TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "AccountTable"}, Tb_Obj)
                Else
                    Me.TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "AccountTable"}, Tb_Obj, CreatedID)
                End If

                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        Public Function InsertInto(ByVal ConnectionString As String, ByVal Value As Model.Category, Optional ByRef CreatedID As Integer = Nothing) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Dim Tb_Obj As New DataTable
                Dim Tb_Row As DataRow = Tb_Obj.NewRow

                If Value.ParentID <> 0 Then
                    Tb_Obj.Columns.Add("ParentID")
                    Tb_Row("ParentID") = CStr(Value.ParentID)
                End If

                Tb_Obj.Columns.Add("Name")
                Tb_Row("Name") = Value.Name

                Tb_Obj.Rows.Add(Tb_Row)

                If Tb_Obj.Rows.Count <= 0 Then Return True

                Me.TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "AccountCategories"}, Tb_Obj, CreatedID)

                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function
#End Region

#Region "Select"
        Public Function GetAllCategories(ByVal ConnectionString As String) As List(Of Model.Category)
            Try
                Dim L_Obj As New List(Of Model.Category)
                Dim Ds_Obj As DataSet = Me.TableManager.ReadTable(ConnectionString, "Select * From AccountCategories")
                If IsNothing(Ds_Obj) = False AndAlso Ds_Obj.Tables.Count <> 0 Then
                    For Each Dr_Row As DataRow In Ds_Obj.Tables.Item(0).Rows
                        Dim Tmp As New Model.Category

                        With Tmp
                            .ID = If(Dr_Row.Item("ID").GetType.Equals(GetType(System.DBNull)) = True, 0, CInt(Dr_Row.Item("ID")))
                            .Name = If(Dr_Row.Item("Name").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Name")))
                            .ParentID = If(Dr_Row.Item("ParentID").GetType.Equals(GetType(System.DBNull)) = True, 0, CInt(Dr_Row.Item("ParentID")))
                        End With

                        If Tmp.ID > 0 Then L_Obj.Add(Tmp)
                    Next
                End If
                Return L_Obj
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Function GetAllAccounts(ByVal ConnectionString As String) As List(Of Model.Account)
            Try
                Dim L_Obj As New List(Of Model.Account)
                Dim Ds_Obj As DataSet = Me.TableManager.ReadTable(ConnectionString, "Select * From AccountTable")
                If IsNothing(Ds_Obj) = False AndAlso Ds_Obj.Tables.Count <> 0 Then
                    For Each Dr_Row As DataRow In Ds_Obj.Tables.Item(0).Rows
                        Dim Tmp As New Model.Account

                        With Tmp
                            .ID = If(Dr_Row.Item("ID").GetType.Equals(GetType(System.DBNull)) = True, 0, CInt(Dr_Row.Item("ID")))
                            .Name = If(Dr_Row.Item("Name").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Name")))
                            .Benutzer = If(Dr_Row.Item("Benutzer").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Benutzer")))
                            .EMail = If(Dr_Row.Item("EMail").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("EMail")))
                            .Icon = If(Dr_Row.Item("Icon").GetType = GetType(System.DBNull) OrElse String.IsNullOrEmpty(CStr(Dr_Row.Item("Icon"))) = True, 22, CInt(Dr_Row.Item("Icon")))
                            .KategorieID = If(Dr_Row.Item("KategorieID").GetType.Equals(GetType(System.DBNull)) = True, 0, CInt(Dr_Row.Item("KategorieID")))
                            .Notiz = If(Dr_Row.Item("Notiz").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Notiz")))
                            .Passwort = If(Dr_Row.Item("Passwort").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Passwort")))
                            .Webseite = If(Dr_Row.Item("Webseite").GetType.Equals(GetType(System.DBNull)) = True, String.Empty, CStr(Dr_Row.Item("Webseite")))
                        End With

                        If Tmp.ID > 0 Then L_Obj.Add(Tmp)
                    Next
                End If
                Return L_Obj
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Function GetMasterPW(ByVal ConnectionString As String, ByRef Passwort As String) As Boolean
            Try
                Dim Command As String = "Select Passwort From AccountTable Where Benutzer='Default'"
                Dim Ds As DataSet = Me.TableManager.ReadTable(ConnectionString, Command)

                If IsNothing(Ds) = False AndAlso Ds.Tables.Count <> 0 AndAlso Ds.Tables.Item(0).Rows.Count <> 0 AndAlso IsDBNull(Ds.Tables.Item(0).Rows(0).Item("Passwort")) = False Then
                    Passwort = CStr(Ds.Tables.Item(0).Rows(0).Item("Passwort"))
                    Return True
                End If

                Return False
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Update"
        Public Function Update(ByVal ConnectionString As String, ByVal Value As Model.Category) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Dim Content As New List(Of Contracts.Database.ITable.UpdateValues.Values)

                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Name", .NewValue = Value.Name})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "ParentID", .NewValue = Value.ParentID})

                Dim UpdateValues As New List(Of Contracts.Database.ITable.UpdateValues)

                UpdateValues.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "ID=" & Value.ID, .Content = Content})

                Return Me.TableManager.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "AccountCategories"}, UpdateValues)
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        Public Function Update(ByVal ConnectionString As String, ByVal Value As Model.Account) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Dim Content As New List(Of Contracts.Database.ITable.UpdateValues.Values)

                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Name", .NewValue = Value.Name})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Benutzer", .NewValue = Value.Benutzer})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "EMail", .NewValue = Value.EMail})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "KategorieID", .NewValue = Value.KategorieID})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Notiz", .NewValue = Value.Notiz})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Passwort", .NewValue = Value.Passwort})
                Content.Add(New Contracts.Database.ITable.UpdateValues.Values With {.Column = "Webseite", .NewValue = Value.Webseite})

                Dim UpdateValues As New List(Of Contracts.Database.ITable.UpdateValues)

                UpdateValues.Add(New Contracts.Database.ITable.UpdateValues With {.Where = "ID=" & Value.ID, .Content = Content})

                Return Me.TableManager.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "AccountTable"}, UpdateValues)
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function
#End Region

#Region "Delete"
        Public Function Delete(ByVal ConnectionString As String, ByVal Value As Model.Category) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Dim IDs As List(Of Integer) = GetCategoryIDs(Value)

                For Each id As Integer In IDs
                    Me.TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table() With {.Name = "AccountTable"}, "KategorieID='" & id & "'")
                    Me.TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table() With {.Name = "AccountCategories"}, "ID=" & id)
                Next

                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        Public Function Delete(ByVal ConnectionString As String, ByVal Value As Model.Account) As Boolean
            Try
                If IsNothing(Value) = True Then Return True

                Me.TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table() With {.Name = "AccountTable"}, "ID=" & Value.ID)

                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        Private Function GetCategoryIDs(ByVal Value As Model.Category) As List(Of Integer)
            Dim L_Obj As New List(Of Integer)

            L_Obj.Add(Value.ID)

            For Each child As Model.Category In Value.Children
                L_Obj.Add(child.ID)
                L_Obj.AddRange(GetCategoryIDs(child))
            Next

            Return L_Obj
        End Function
#End Region

    End Class
End Namespace
