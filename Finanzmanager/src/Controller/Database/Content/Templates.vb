Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.Model.Converter

Namespace Finanzmanager.Controller.Database.Content
    ''' <summary>
    ''' Same operations as Regular, but on the "Vorlagen" table. Here most failures are also shown
    ''' to the user in a message box.
    ''' </summary>
    Public Class Templates
        Implements IDisposable

#Region "Properties"
        Private Property TableManager As ITable
        Private Property MonthWriter As Bookings
#End Region

        Public Sub New(ByVal TableManagement As ITable, ByVal WriteMonth As Bookings)
            TableManager = TableManagement
            MonthWriter = WriteMonth
        End Sub

        ''' <summary>
        '''     Inserts multiple entries (List of BookingTemplate)
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">List of Bookings</param>
        ''' <returns>Flag if process succeed</returns>
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Values As List(Of Model.BookingTemplate)) As Boolean
            Try
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                Dim UpdateTable As DataTable = Finanzmanager.Classes.Functions.Converter.BookingTemplate.ToDataTable(Values)
                If UpdateTable.Rows.Count <= 0 Then Return True

                'Inserts values into Database
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Vorlagen"}, UpdateTable)

                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                ' After the message box the error still goes to the central handler, and False is
                ' returned instead of throwing.
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Insert a new Booking
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">Booking to save</param>
        Public Function InsertInto(ByVal ConnectionString As String, ByVal Values As Model.BookingTemplate) As Boolean
            Try
                If IsNothing(Values) = True Then Return True

                'Creates Datatable with changes..
                Dim UpdateTemplates As New List(Of Model.BookingTemplate)
                UpdateTemplates.Add(Values)

                Dim UpdateTable As DataTable = Finanzmanager.Classes.Functions.Converter.BookingTemplate.ToDataTable(UpdateTemplates)
                If UpdateTable.Rows.Count <= 0 Then Return True

                'Inserts values into table
                TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Vorlagen"}, UpdateTable)

                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        '''     Get a templates from a user
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="User">User</param>
        ''' <returns>List of Templates</returns>
        Public Function GetTemplates(ByVal ConnectionString As String, ByVal User As Model.User) As List(Of Model.BookingTemplate)
            Dim SQL As String
            Dim Dataset As DataSet
            Dim Datatable As DataTable
            Dim Templates As New List(Of Model.BookingTemplate)

            Try
                ' Templates come back sorted by Bezeichnung. Only the given user's rows are read.
                SQL = "Select * From Vorlagen Where UserID='" & User.ID.ToString & "' Order By Bezeichnung"
                Dataset = TableManager.ReadTable(ConnectionString, SQL)

                ' A missing DataSet gives an empty list rather than an error.
                If IsNothing(Dataset) = True Then Return Templates

                Datatable = Dataset.Tables(0)
                Templates = Finanzmanager.Classes.Functions.Converter.BookingTemplate.ToBookingTemplate(Datatable)
            Catch ex As Exception
                ' The user sees the message first. The wrapped exception is still thrown to the
                ' caller afterwards.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [GetTemplates]", ex)
            End Try

            Return Templates
        End Function


        ''' <summary>
        '''     Update one (1) columns line
        ''' </summary>
        ''' <param name="ConnectionString">ConnectionString</param>
        ''' <param name="Values">List of values (ITable.UpdateValues)</param>
        ''' <returns>Return flag if process succeed</returns>
        Public Function Update(ByVal ConnectionString As String, ByVal Values As List(Of ITable.UpdateValues)) As Boolean
            Try
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                'Update Database
                TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "Vorlagen"}, Values)

                Return True
            Catch ex As Exception
                ' Unlike the other methods here, the update error box uses OkOnly without the
                ' exclamation icon. It still returns False after reporting.
                MsgBox(ex.Message, MsgBoxStyle.OkOnly)
                GlobalExceptionHandler(ex)
                Return False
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
                ' Where is passed on unchanged. Text values inside it need their single quotes
                ' doubled by the caller.
                Return TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = "Vorlagen"}, Where)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Throw Finanzmanager.Classes.Functions.Common.CreateNewException("Function [Delete]", ex)
            End Try
        End Function


#Region "IDisposable Support"
        Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Dispose only drops the two references. It does not dispose the objects themselves,
            ' which were handed in through the constructor. Repeated calls change nothing further.
            If Not Me.disposedValue Then
                If disposing Then
                    MonthWriter = Nothing
                    TableManager = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
