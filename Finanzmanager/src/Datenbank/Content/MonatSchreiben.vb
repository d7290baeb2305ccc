Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.Funktionen

Namespace Finanzmanager.Datenbank.Content

    ''' <summary>
    ''' This class manage all tasks to update or write or delete a monthtable
    ''' </summary>
    Public Class MonatSchreiben

        ''' <summary>
        ''' Create a new instance of class [MonatSchreiben]
        ''' </summary>
        ''' <param name="TableManagement">the database table interface</param>
        Public Sub New(TableManagement As Global.Contracts.Database.ITable)
            ' This class only turns records into DataTables or update lists and hands them to the
            ' table interface.
            Me.TableManager = TableManagement
        End Sub

        ''' <summary>
        ''' The Tablemanager
        ''' </summary>
        Private Property TableManager As Global.Contracts.Database.ITable

        ''' <summary>
        ''' Inserts the values [Values] into a monthtable [Jahr] with the month [Monat]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Monat">the month</param>
        ''' <param name="Jahr">the Table (year)</param>
        ''' <param name="Values">the values</param>
        ''' <returns>true, if insert was successfully</returns>
        Public Function InsertInto(ConnectionString As String, Monat As Byte, Jahr As String, Values As List(Of Record)) As Boolean
            Try
                ' A missing or empty list counts as success, so a True result does not prove that
                ' any row was written.
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                Dim DTValues As DataTable = Converter.RecordToMonthDataTable(Values, Monat)

                ' The converter may yield no rows for the given records; then nothing is inserted
                ' and True is still returned.
                If DTValues.Rows.Count <= 0 Then Return True

                ' The year string is used directly as the table name, so each year has its own
                ' table.
                TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = Jahr}, DTValues)
                Return True
            Catch ex As Exception
                ' Errors are shown, passed to the global handler and reported as False; they are
                ' never rethrown to the caller.
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Write a [Record] into a monthtable
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Monat">the month as byte</param>
        ''' <param name="Jahr">the table name</param>
        ''' <param name="Values">the record to write</param>
        ''' <returns>true if insert was successfully</returns>
        Public Function InsertInto(ConnectionString As String, Monat As Byte, Jahr As String, Values As Record) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                Dim LSTValues As New List(Of Record)
                LSTValues.Add(Values)

                Dim DTValues As DataTable = Converter.RecordToMonthDataTable(LSTValues, Monat)

                If DTValues.Rows.Count <= 0 Then Return True

                TableManager.InsertLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = Jahr}, DTValues)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates a [Record] in the table [jahr]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Jahr">the table name</param>
        ''' <param name="Values">the new values as record</param>
        ''' <param name="Where">a where condition</param>
        ''' <returns>true if the update was successfully</returns>
        Public Function Update(ConnectionString As String, Jahr As String, Values As Record, Where As String) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                Dim LSTValues As New List(Of Record)
                LSTValues.Add(Values)

                ' Month 0 is passed here, while the insert methods pass the caller's month; every
                ' column the converter produces becomes an update value.
                Dim DTValues As DataTable = Converter.RecordToMonthDataTable(LSTValues, 0)
                Dim UpdateValues As New List(Of Global.Contracts.Database.ITable.UpdateValues)

                For Each row As DataRow In DTValues.Rows
                    Dim UpDaValue As New Global.Contracts.Database.ITable.UpdateValues
                    For Each column As DataColumn In DTValues.Columns
                        With UpDaValue
                            .Content.Add(New Global.Contracts.Database.ITable.UpdateValues.Values With {.Column = column.ColumnName, .NewValue = row.Item(column)})
                            ' Where is set on every column pass with the same value, so each row's
                            ' update carries exactly this one condition.
                            .Where = Where
                        End With
                    Next
                    ' One UpdateValues per converted row; a single record gives one entry.
                    UpdateValues.Add(UpDaValue)
                Next

                ' If the converter yields no rows, UpdateLine is not called.
                If UpdateValues.Count <= 0 Then Return True

                TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = Jahr}, UpdateValues)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Updates a [Record] in the table [jahr]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Jahr">the table name</param>
        ''' <param name="Values">the new values as records</param>
        ''' <returns>true if the update was successfully</returns>
        Public Function Update(ConnectionString As String, Jahr As String, Values As List(Of Global.Contracts.Database.ITable.UpdateValues)) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                If Values.Count <= 0 Then Return True

                TableManager.UpdateLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = Jahr}, Values)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Delete a [Record] in the table [Jahr]
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="Jahr">the tablename</param>
        ''' <param name="Where">the where condition</param>
        ''' <returns>true if the delete was successfully</returns>
        Public Function Delete(ConnectionString As String, Jahr As String, Where As String) As Boolean
            Try
                ' A blank condition returns True without calling DeleteLine, so no delete without
                ' a condition ever reaches the table interface.
                If String.IsNullOrWhiteSpace(Where) = True Then Return True
                ' Unlike insert and update, the result of the table interface is passed back
                ' instead of a fixed True.
                Return TableManager.DeleteLine(ConnectionString, New Global.Contracts.Database.ITable.Table With {.Name = Jahr}, Where)
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
