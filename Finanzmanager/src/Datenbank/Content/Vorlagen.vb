Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.Funktionen

Namespace Finanzmanager.Datenbank.Content
    ''' <summary>
    ''' This class manage all entrys of the table named as [Vorlagen]
    ''' </summary>
    Public Class Vorlagen

        ''' <summary>
        ''' Creates a new instance of class [Vorlagen]
        ''' </summary>
        ''' <param name="TableManagement">the database table interface</param>
        ''' <param name="WriteMonth">the monthwriter implementation (for update)</param>
        Public Sub New(TableManagement As Global.Contracts.Database.ITable, WriteMonth As MonatSchreiben)
            Me.TableManager = TableManagement
            Me.MonthWriter = WriteMonth
        End Sub

        ''' <summary>
        ''' The TableManager
        ''' </summary>
        Private Property TableManager As Global.Contracts.Database.ITable

        ''' <summary>
        ''' The MonthWriter
        ''' </summary>
        Private Property MonthWriter As MonatSchreiben

        ''' <summary>
        ''' Inserts a list of records into the table [Vorlagen]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Values">the values</param>
        ''' <returns>true if insert was successfully</returns>
        Public Function InsertInto(ConnectionString As String, Values As List(Of Record)) As Boolean
            Try
                ' A missing or empty list counts as success without touching the table.
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                Dim DTValues As DataTable = Converter.RecordToVorlageDataTable(Values)

                If DTValues.Rows.Count <= 0 Then Return True

                ' The table name is fixed; all templates of all users share the table Vorlagen.
                TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, DTValues)
                Return True
            Catch ex As Exception
                MsgBox(ex)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Inserts a single record into the table [Vorlagen]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Values">the record</param>
        ''' <returns>true if insert was successfully</returns>
        Public Function InsertInto(ConnectionString As String, Values As Record) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                Dim LSTValues As New List(Of Record)
                LSTValues.Add(Values)

                Dim DTValues As DataTable = Converter.RecordToVorlageDataTable(LSTValues)
                If DTValues.Rows.Count <= 0 Then Return True

                ' The record is wrapped in a one-item list so the same converter as the list
                ' overload can be used.
                TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, DTValues)
                Return True
            Catch ex As Exception
                MsgBox(ex)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns all Templates for the user
        ''' </summary>
        ''' <param name="ConnectionString">the connection string</param>
        ''' <param name="User">the user</param>
        ''' <returns>the templates</returns>
        Public Function GetTemplates(ConnectionString As String, User As PrivateTypes.Class.User) As List(Of Record)
            Dim Values As New List(Of Record)
            Try
                ' Single quotes in the user ID are doubled so the value stays inside the string
                ' literal; the templates come back sorted by Bezeichnung.
                Dim Str As String = "Select * From Vorlagen Where UserID='" & User.ID.ToString.Replace("'", "''") & "' Order By Bezeichnung"

                Dim DSValues As DataSet = TableManager.ReadTable(ConnectionString, Str)
                ' With no dataset the empty list is returned, never Nothing.
                If IsNothing(DSValues) = True Then Return Values

                ' Only the first table of the dataset is read.
                Dim DTValues As DataTable = DSValues.Tables.Item(0)

                Values = Converter.DataTableToRecord(DTValues)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Dim NewEx As Exception = Allgemeines.CreateNewException("Function [GetTemplates]", ex)
                ' Unlike the write methods, read errors are shown and then rethrown wrapped, so
                ' callers of GetTemplates must handle exceptions.
                Throw NewEx
            End Try
            Return Values
        End Function

        ''' <summary>
        ''' Update a recored in table [Vorlagen]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Values">the records as updatevalues</param>
        ''' <returns>true if update was successfully</returns>
        Public Function Update(ConnectionString As String, Values As List(Of Global.Contracts.Database.ITable.UpdateValues)) As Boolean
            Try
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, Values)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Delete records in the table [Vorlagen]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Where">the where condition</param>
        ''' <returns>true if delete was successfully</returns>
        Public Function Delete(ConnectionString As String, Where As String) As Boolean
            Try
                ' Where is passed on as given; a blank condition is not filtered out here as it is
                ' in MonatSchreiben.Delete.
                Dim Result As Boolean = TableManager.DeleteLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = "Vorlagen"}, Where)
                Return Result
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Dim NewEx As Exception = Allgemeines.CreateNewException("Function [Delete]", ex)
                Throw NewEx
            End Try
        End Function
    End Class
End Namespace
