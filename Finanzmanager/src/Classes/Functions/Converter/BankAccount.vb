' Converts bank account rows between a DataTable and a list of Model.BankAccount. Reading maps
' columns by name without regard to case and puts defaults in place of DBNull. Writing builds a
' fresh table whose columns FillDataRow adds when the first account is written. Each method wraps
' any error in an Exception naming the function, with the cause as the inner exception.
Imports System.Linq
Imports System.Collections.Generic

Namespace Finanzmanager.Classes.Functions.Converter

    Public Class BankAccount

        ''' <summary>
        ''' An empty table gives an empty list; every row yields one object, even if none of its
        ''' columns is known, and unknown columns are skipped.
        ''' </summary>
        Public Shared Function ToBankAccount(ByVal ItemsTable As DataTable) As List(Of Model.BankAccount)

            Try

                Dim _resultlist As New List(Of Model.BankAccount)

                If ItemsTable.Rows.Count > 0 Then

                    For Each _DataRow As DataRow In ItemsTable.Rows

                        Dim _BankAccount As New Model.BankAccount

                        For Each _Column As DataColumn In ItemsTable.Columns

                            With _BankAccount
                                ' Both sides are lower case, so a column named NAME or name fills
                                ' Name.
                                Select Case _Column.ColumnName.ToLower
                                    Case LCase("ID")
                                        ' DBNull is detected by the value's type and turned into 0
                                        ' here.
                                        .ID = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), 0, CInt(_DataRow(_Column)))

                                    Case LCase("StartKontostand")
                                        ' The value goes through a string and back to Decimal, so
                                        ' the conversion follows the current culture's number
                                        ' format.
                                        .StartBalance = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), Decimal.Zero, CDec(Common.FormatCurrency("{0:f2}", CDec(CStr(_DataRow(_Column))))))

                                    Case LCase("Name")
                                        .Name = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), "", CStr(_DataRow(_Column)))

                                    Case LCase("UserID")
                                        .UserID = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), 0, CInt(_DataRow(_Column)))

                                    Case LCase("IsDefault")
                                        .IsDefault = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), False, Convert.ToBoolean(_DataRow(_Column)))

                                    Case LCase("StartDate")
                                        ' A missing start date becomes the moment of conversion,
                                        ' so two reads of the same row can differ.
                                        .StartDate = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), Now, CDate(_DataRow(_Column)))

                                    Case LCase("Notiz")
                                        .Notice = If(_DataRow(_Column).GetType.IsEquivalentTo(GetType(Global.System.DBNull)), String.Empty, CStr(_DataRow(_Column)))

                                End Select
                            End With

                        Next

                        _resultlist.Add(_BankAccount)

                    Next

                End If

                Return _resultlist

            Catch ex As Exception
                Throw New Exception("Function [ConvertTableToKonto]", ex)
            End Try

        End Function

        ''' <summary>
        ''' An empty list gives a table with no rows and no columns. No ID column is written, so
        ''' reading this table back with ToBankAccount never sets ID.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Values As List(Of Model.BankAccount)) As DataTable

            Try

                Dim _dataTable As New DataTable

                For Each _BankAccount As Model.BankAccount In Values

                    Dim _datarow As DataRow = _dataTable.NewRow
                    _dataTable.Rows.Add(_datarow)

                    ' Columns are created while the first row is filled; later rows find them in
                    ' place.
                    FillDataRow(_BankAccount, _datarow)

                Next

                Return _dataTable

            Catch ex As Exception
                Throw New Exception("Function [ConvertKontoToTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' Returns True or throws; the column types are Decimal, String, Integer, Boolean, Date and
        ''' String in that order.
        ''' </summary>
        Private Shared Function FillDataRow(ByVal Value As Model.BankAccount, ByRef DataRow As DataRow) As Boolean

            Try

                If Not DataRow.Table.Columns.Contains("StartKontostand") Then DataRow.Table.Columns.Add("StartKontostand", GetType(Decimal))

                If Not DataRow.Table.Columns.Contains("Name") Then DataRow.Table.Columns.Add("Name", GetType(String))

                If Not DataRow.Table.Columns.Contains("UserID") Then DataRow.Table.Columns.Add("UserID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("IsDefault") Then DataRow.Table.Columns.Add("IsDefault", GetType(Boolean))

                If Not DataRow.Table.Columns.Contains("StartDate") Then DataRow.Table.Columns.Add("StartDate", GetType(Date))

                If Not DataRow.Table.Columns.Contains("Notiz") Then DataRow.Table.Columns.Add("Notiz", GetType(String))

                DataRow("StartKontostand") = Value.StartBalance
                DataRow("Name") = Value.Name
                DataRow("UserID") = Value.UserID
                DataRow("IsDefault") = Value.IsDefault
                DataRow("StartDate") = Value.StartDate
                DataRow("Notiz") = Value.Notice

                Return True

            Catch ex As Exception
                Throw New Exception("Function[FillDataRow]", ex)
            End Try

        End Function

    End Class

End Namespace
