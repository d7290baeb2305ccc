Imports Finanzmanager.Classes.Functions

Namespace Finanzmanager.Controller.Database.Content
    ''' <summary>
    ''' Holds the data-access methods for bank accounts, all of which work on the table named
    ''' "Konten" through the injected table manager.
    ''' </summary>
    Public Class BankAccount

        ''' <summary>
        ''' Every method calls through the stored table manager, so the argument must be set before
        ''' any of them is used.
        ''' </summary>
        Public Sub New(ByVal TableManagement As Contracts.Database.ITable)
            Me.TableManager = TableManagement
        End Sub

        Private Property TableManager As Contracts.Database.ITable

#Region "Insert"
        ''' <summary>
        ''' Wraps the single account in a list so the shared list-to-table converter can be used;
        ''' CreatedID is filled by InsertLine, and it stays unchanged when a Nothing account or an
        ''' empty converted table ends the call early with True.
        ''' </summary>
        Public Function Insert(ByVal BankAccount As Model.BankAccount, ByVal ConnectionString As String, ByRef CreatedID As Integer) As Boolean
            Try
                If IsNothing(BankAccount) = True Then Return True

                Dim L_BankAccount As New List(Of Model.BankAccount)
                L_BankAccount.Add(BankAccount)

                Dim Bankaccount_Tab As DataTable = Finanzmanager.Classes.Functions.Converter.BankAccount.ToDataTable(L_BankAccount)

                If Bankaccount_Tab.Rows.Count <= 0 Then Return True

                Return Me.TableManager.InsertLine(ConnectionString, New Contracts.Database.ITable.Table() With {.Name = "Konten"}, Bankaccount_Tab, CreatedID)

            Catch ex As Exception
                ' Passes the error to the global handler, then rethrows the original exception.
                GlobalExceptionHandler(Common.CreateNewException("Function[Insert] Class[Konto]", ex))
                Throw
            End Try
        End Function
#End Region

#Region "Update"
        Public Function Update(ByVal ConnectionString As String, Values As List(Of Contracts.Database.ITable.UpdateValues)) As Boolean
            Try
                ' A Nothing or empty Values list counts as success, and no database call is made.
                If IsNothing(Values) = True Then Return True
                If Values.Count <= 0 Then Return True

                Return Me.TableManager.UpdateLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Konten"}, Values)
            Catch ex As Exception
                MsgBox(ex.Message)
                GlobalExceptionHandler(ex)
                ' For a Boolean result, Nothing converts to False, so callers see False after the
                ' message box.
                Return Nothing
            End Try
        End Function
#End Region

#Region "Delete"
        Public Function Delete(ByVal ConnectionString As String, Where As String) As Boolean
            Try
                ' The Where text is passed unchanged to DeleteLine, which decides which rows are
                ' removed.
                Return Me.TableManager.DeleteLine(ConnectionString, New Contracts.Database.ITable.Table With {.Name = "Konten"}, Where)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Throw Common.CreateNewException("Function [Delete]", ex)
            End Try
        End Function
#End Region

#Region "Get"
        ''' <summary>
        ''' Reads the account that matches both UserID, compared as quoted text, and ID; with no
        ''' match it returns a new empty BankAccount rather than Nothing, and with several matches
        ''' only the first row is returned.
        ''' </summary>
        Public Function GetBankAccount(ByVal UserID As Integer, ByVal ID As Integer, ByVal ConnectionString As String) As Model.BankAccount
            Try
                Dim L_Konto As List(Of Model.BankAccount) = Nothing
                Dim Dt_Konto As DataTable = Nothing
                Dim Ds_Konto As DataSet = Me.TableManager.ReadTable(ConnectionString, "Select * From Konten Where UserID='" & UserID.ToString & "' And ID=" & ID)

                ' Only the first table of the returned DataSet is read.
                Dt_Konto = Ds_Konto.Tables.Item(0)
                L_Konto = Converter.BankAccount.ToBankAccount(Dt_Konto)

                If L_Konto.Count <= 0 Then Return New Model.BankAccount
                Return L_Konto.Item(0)
            Catch ex As Exception
                Throw Common.CreateNewException("Function [BenutzerKontos] (Spezielles Konto)", ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns every account row for the user, which is an empty list when none exist.
        ''' </summary>
        Public Function GetBankAccount(ByVal UserID As Integer, ByVal ConnectionString As String) As List(Of Model.BankAccount)
            Try
                Dim Dt_Konto As DataTable = Nothing
                Dim Ds_Konto As DataSet = Me.TableManager.ReadTable(ConnectionString, "Select * From Konten Where UserID='" & UserID.ToString & "'")

                Dt_Konto = Ds_Konto.Tables.Item(0)

                Return Converter.BankAccount.ToBankAccount(Dt_Konto)
            Catch ex As Exception
                Throw Common.CreateNewException("Function [BenutzerKontos] (Alle Kontos)", ex)
            End Try
        End Function
#End Region

    End Class
End Namespace
