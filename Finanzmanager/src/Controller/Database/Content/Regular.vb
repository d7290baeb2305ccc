Imports Finanzmanager.Model.Converter
Imports Finanzmanager.Contracts.Database

Namespace Finanzmanager.Controller.Database.Content
    ''' <summary>
    ''' Reads and writes the "Laufendes" table. Insert and update methods report failures and return
    ''' False. Read and delete methods wrap the failure in a new exception and throw it.
    ''' </summary>
    Public Class Regular
        Private Property TableManager As ITable
        Private Property MonthWriter As Bookings

        Public Sub New(ByVal TableManagement As ITable, ByVal WriteMonth As Bookings)
            TableManager = TableManagement
            MonthWriter = WriteMonth
        End Sub

        ''' <summary>
        '''     Inserts multiple entries (List of RegularBooking)
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">List of Bookings</param>
        ''' <returns>Flag if process succeed</returns>
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Values As List(Of Model.RegularBooking)) As Boolean
            Try
                ' Nothing or an empty list counts as success and never reaches the database. True
                ' means "no error", not "rows written".
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                Dim UpdateTable As DataTable = Finanzmanager.Classes.Functions.Converter.RegularBooking.ToDataTable(Values)
                ' The converter may yield no rows, so the emptiness check is repeated on the
                ' table.
                If UpdateTable.Rows.Count <= 0 Then Return True

                'Inserts values into Database
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Laufendes"}, UpdateTable)

                Return True
            Catch ex As Exception
                ' Only this bulk overload also shows the error to the user. The single-booking
                ' overloads just pass it to GlobalExceptionHandler.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Insert a new Booking
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">Booking to save</param>
        ''' <param name="NewID">Returns the new row ID</param>
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Values As Model.RegularBooking, ByRef NewID As Integer) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                'Creates Datatable with changes..
                Dim UpdateTable As DataTable = Finanzmanager.Classes.Functions.Converter.RegularBooking.ToDataTable(Values)
                If UpdateTable.Rows.Count <= 0 Then Return True

                'Inserts values into table
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Laufendes"}, UpdateTable, NewID)

                Return True
            Catch ex As Exception
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Insert a new Booking
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">Booking to save</param>
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Values As Model.RegularBooking) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                'Creates Datatable with changes..
                Dim UpdateTable As DataTable = Finanzmanager.Classes.Functions.Converter.RegularBooking.ToDataTable(Values)
                If UpdateTable.Rows.Count <= 0 Then Return True

                'Inserts values into table
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Laufendes"}, UpdateTable)

                Return True
            Catch ex As Exception
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Update one (1) columns line
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">List of values (ITable.UpdateValues)</param>
        ''' <returns>Return flag if process succeed</returns>
        Public Function Update(ByVal ConnectionString As String, ByVal Values As List(Of ITable.UpdateValues)) As Boolean
            Try
                ' An empty change list returns True without contacting the database.
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                'Update Database
                TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "Laufendes"}, Values)

                Return True
            Catch ex As Exception
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Get all content's (List of RegularBooking)
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="User">User</param>
        ''' <returns>List of RegularBooking's</returns>
        Public Function GetAllContent(ByVal ConnectionString As String, ByVal User As Model.User) As List(Of Model.RegularBooking)
            Try
                Dim Content As New List(Of Model.RegularBooking)

                Dim Table As New ITable.Table With {.Name = "Laufendes"}

                'Get the entries
                Dim Dataset As DataSet = TableManager.ReadTable(ConnectionString, "Select * From " & Table.Name & " Where UserID='" & User.ID.ToString & "'")
                ' Expects ReadTable to return a DataSet with at least one table. Anything else
                ' fails here and is rethrown wrapped.
                Dim Datatable As DataTable = Dataset.Tables(0)

                If Datatable.Rows.Count > 0 Then
                    'Convert all returns
                    For Each Row As DataRow In Datatable.Rows
                        Content.Add(Finanzmanager.Classes.Functions.Converter.RegularBooking.ToRegularBooking(Row))
                    Next
                End If

                Return Content
            Catch ex As Exception
                ' The wrapped exception names the function, so the caller sees where the read
                ' failed.
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [GetAllContent]", ex)
            End Try
        End Function

        ''' <summary>
        '''     Get all content's (List of RegularBooking) with a specific kind
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="User">User</param>
        ''' <param name="Kind">Kind</param>
        ''' <returns>List of RegularBooking's</returns>
        Public Function GetAllContent(ByVal ConnectionString As String, ByVal User As Model.User, ByVal Kind As String) As List(Of Model.RegularBooking)
            Try
                Dim Content As New List(Of Model.RegularBooking)

                Dim Table As New ITable.Table With {.Name = "Laufendes"}

                'Get the entries
                Dim Dataset As DataSet = TableManager.ReadTable(ConnectionString, "Select * From " & Table.Name & " Where UserID='" & User.ID.ToString & "' And Art='" & Replace(Kind, "'", "''") & "'")
                Dim Datatable As DataTable = Dataset.Tables(0)

                If Datatable.Rows.Count > 0 Then
                    'Convert all returns
                    For Each Row As DataRow In Datatable.Rows
                        Content.Add(Finanzmanager.Classes.Functions.Converter.RegularBooking.ToRegularBooking(Row))
                    Next
                End If

                Return Content
            Catch ex As Exception
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [GetAllContent]", ex)
            End Try
        End Function


        ''' <summary>
        '''     Get a single content (RegularBooking)
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="User">User</param>
        ''' <param name="ID">ID of content</param>
        ''' <returns>RegularBooking if succeed, else an empty RegularBooking</returns>
        Public Function GetSingleContent(ByVal ConnectionString As String, ByVal User As Model.User, ByVal ID As Integer) As Model.RegularBooking
            Try
                Dim Content As New Model.RegularBooking

                Dim Table As New ITable.Table With {.Name = "Laufendes"}

                Dim Dataset As DataSet = TableManager.ReadTable(ConnectionString, "Select * From " & Table.Name & " Where UserID='" & User.ID.ToString & "' And ID=" & ID)
                Dim Datatable As DataTable = Dataset.Tables(0)

                If Datatable.Rows.Count > 0 Then
                    ' If several rows match, each one overwrites Content, so the last row wins.
                    ' With no match, the empty RegularBooking created above is returned instead of
                    ' Nothing.
                    For Each Row As DataRow In Datatable.Rows
                        Content = Finanzmanager.Classes.Functions.Converter.RegularBooking.ToRegularBooking(Row)
                    Next
                End If

                Return Content
            Catch ex As Exception
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [GetSingleContent]", ex)
            End Try
        End Function

        ''' <summary>
        '''     Delete one (1) columns line
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Where">Where criteria (Example: ID=5 Or ISBN='5642-1331')</param>
        ''' <returns>Return flag if process succeed</returns>
        Public Function Delete(ByVal ConnectionString As String, ByVal Where As String) As Boolean
            Try
                ' Where goes to DeleteLine unchanged. Any text value in it must already have its
                ' single quotes doubled, as done for Kind in GetAllContent.
                Return TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = "Laufendes"}, Where)
            Catch ex As Exception
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [Delete]", ex)
            End Try
        End Function
    End Class
End Namespace
