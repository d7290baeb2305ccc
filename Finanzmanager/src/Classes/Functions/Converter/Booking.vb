#Region " Import "

Imports System.Collections.Generic
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Data

#End Region ' Import

#Region " FunctionConverterBooking "

Namespace Finanzmanager.Classes.Functions.Converter

    ''' <summary>
    ''' Converts bookings between model lists and DataTables whose column names are German.
    ''' </summary>
    Public Class Booking

#Region " New "

        ''' <summary>
        ''' Builds a one-row table for a single booking.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Value As Model.Booking) As DataTable

            ' Any failure, including one from FillDataRow, surfaces as a plain Exception whose
            ' message names this function, so callers can't catch a specific exception type from
            ' here.
            Try

                ' The new table has no columns yet; FillDataRow adds all of them while filling
                ' this first row.
                Dim _dataTable As New DataTable
                ' The row is created while the table is still columnless; columns added to the
                ' table later extend existing rows, which is why this order works.
                Dim _datarow As DataRow = _dataTable.NewRow

                ' The row must belong to the table before FillDataRow, which reads DataRow.Table
                ' to add columns.
                _dataTable.Rows.Add(_datarow)

                ' The Boolean result of FillDataRow is ignored here, because it only ever returns
                ' True or throws.
                FillDataRow(Value, _datarow)

                Return _dataTable

            Catch ex As Exception
                ' A failure inside FillDataRow arrives already wrapped, so the chain is this
                ' message, then "Function[FillDataRow]", then the original error.
                Throw New Exception("Function[ToDataTable]", ex)
            End Try

        End Function

#End Region ' New

#Region " Alt "

        ''' <summary>
        ''' An empty list returns a table with no columns.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Values As List(Of Model.Booking)) As DataTable

            ' A Values list of Nothing fails at the For Each, and that error is wrapped in the
            ' same way as a row failure.
            Try

                Dim _dataTable As New DataTable

                ' Only the first booking creates the columns; on later bookings every Contains
                ' check in FillDataRow is true, so they just write values.
                For Each _Booking As Model.Booking In Values

                    Dim _datarow As DataRow = _dataTable.NewRow
                    ' Rows are added in list order, so row i of the table is booking i of the
                    ' list.
                    _dataTable.Rows.Add(_datarow)

                    FillDataRow(_Booking, _datarow)

                Next

                ' With an empty list no row is filled, so no column is ever added.
                Return _dataTable

            Catch ex As Exception
                Throw New Exception("Function[ToDataTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' Each booking's own Month fills the Monat column.
        ''' </summary>
        Public Shared Function ToMonthDataTable(ByVal Values As List(Of Model.Booking), Optional ByVal Monat As Byte = 0) As DataTable

            ' The body matches the list overload of ToDataTable; only the wrapped error message
            ' differs.
            Try

                Dim _dataTable As New DataTable

                For Each _Booking As Model.Booking In Values

                    ' Each booking gets one row, filled by the same FillDataRow as the other
                    ' overloads, so both tables share one column layout.
                    Dim _datarow As DataRow = _dataTable.NewRow
                    _dataTable.Rows.Add(_datarow)

                    FillDataRow(_Booking, _datarow)
                Next

                Return _dataTable

            Catch ex As Exception
                ' This message has a space before the bracket, unlike the ToDataTable messages.
                Throw New Exception("Function [ToMonthDataTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' A missing column or DBNull gives the default shown on each line. Monat and Typ are not
        ''' read back.
        ''' </summary>
        Public Shared Function ToBooking(ByVal Values As DataTable) As List(Of Model.Booking)

            ' A conversion error in any row, such as text that CInt or CDate cannot parse, aborts
            ' the whole list and is wrapped here.
            Try

                Dim _resultlist As New List(Of Model.Booking)

                ' One booking is produced per row, in row order, so the result has as many entries
                ' as Values.Rows.
                For Each _Datarow As DataRow In Values.Rows

                    Dim _booking As New Model.Booking

                    With _booking
                        ' Contains is tested first because indexing an unknown column throws;
                        ' AndAlso stops before the lookup.
                        .ID = If(Values.Columns.Contains("ID") AndAlso Not TypeOf _Datarow("ID") Is DBNull, CInt(_Datarow("ID")), 0)
                        ' The default is 1/1/0001 (Date.MinValue), not today.
                        .Date = If(Values.Columns.Contains("Datum") AndAlso Not TypeOf _Datarow("Datum") Is DBNull, CDate(_Datarow("Datum")), New Date(1, 1, 1))
                        ' ToString gives the text form of whatever type the column holds, so a
                        ' numeric column still yields text rather than failing.
                        .Purpose = If(Values.Columns.Contains("Verwendungszweck") AndAlso Not TypeOf _Datarow("Verwendungszweck") Is DBNull, _Datarow("Verwendungszweck").ToString, "")
                        ' A Decimal column written by FillDataRow is read back unchanged, e.g.
                        ' 12.50 stays 12.50; text values are parsed by CDec using the current
                        ' culture.
                        .Amount = If(Values.Columns.Contains("Betrag") AndAlso Not TypeOf _Datarow("Betrag") Is DBNull, CDec(_Datarow("Betrag")), Decimal.Zero)
                        .Category = If(Values.Columns.Contains("Kategorie") AndAlso Not TypeOf _Datarow("Kategorie") Is DBNull, _Datarow("Kategorie").ToString, "")
                        ' CInt rounds a fractional value to the nearest even number, e.g. 2.5
                        ' gives 2 and 3.5 gives 4.
                        .CategoryID = If(Values.Columns.Contains("KategorieID") AndAlso Not TypeOf _Datarow("KategorieID") Is DBNull, CInt(_Datarow("KategorieID")), 0)
                        .Notice = If(Values.Columns.Contains("Notiz") AndAlso Not TypeOf _Datarow("Notiz") Is DBNull, _Datarow("Notiz").ToString, "")
                        .Kind = If(Values.Columns.Contains("Art") AndAlso Not TypeOf _Datarow("Art") Is DBNull, _Datarow("Art").ToString, "")
                        .UserID = If(Values.Columns.Contains("UserID") AndAlso Not TypeOf _Datarow("UserID") Is DBNull, CInt(_Datarow("UserID")), 0)
                        ' IDLaufendes is the column FillDataRow fills from RegularBookingID, so
                        ' this mapping makes the value survive a round trip.
                        .RegularBookingID = If(Values.Columns.Contains("IDLaufendes") AndAlso Not TypeOf _Datarow("IDLaufendes") Is DBNull, CInt(_Datarow("IDLaufendes")), 0)
                        .BankAccountID = If(Values.Columns.Contains("KontoID") AndAlso Not TypeOf _Datarow("KontoID") Is DBNull, CInt(_Datarow("KontoID")), 0)
                        .DocumentID = If(Values.Columns.Contains("DokumentID") AndAlso Not TypeOf _Datarow("DokumentID") Is DBNull, CInt(_Datarow("DokumentID")), 0)
                        ' CBool accepts numbers (0 is False) as well as "True"/"False" text.
                        .IsOffsetBooking = If(Values.Columns.Contains("isUmbuchung") AndAlso Not TypeOf _Datarow("isUmbuchung") Is DBNull, CBool(_Datarow("isUmbuchung")), False)
                        ' UmbuchungID and GegenkontoID mirror the assignments in FillDataRow,
                        ' mapping to OffsetBookingID and OffsetBankAccountID respectively.
                        .OffsetBookingID = If(Values.Columns.Contains("UmbuchungID") AndAlso Not TypeOf _Datarow("UmbuchungID") Is DBNull, CInt(_Datarow("UmbuchungID")), 0)
                        .OffsetBankAccountID = If(Values.Columns.Contains("GegenkontoID") AndAlso Not TypeOf _Datarow("GegenkontoID") Is DBNull, CInt(_Datarow("GegenkontoID")), 0)
                    End With

                    ' The booking is added even when every column was missing, in which case it
                    ' holds only the defaults.
                    _resultlist.Add(_booking)

                Next

                Return _resultlist

            Catch ex As Exception
                Throw New Exception("Function [ToBooking]", ex)
            End Try

        End Function

#End Region ' Alt

#Region " Sub "

        ''' <summary>
        ''' Defines the booking columns on first use. ID is not written, so ToBooking on this output
        ''' gives ID 0.
        ''' </summary>
        Private Shared Function FillDataRow(ByVal Value As Model.Booking, ByRef DataRow As DataRow) As Boolean

            ' The function returns True on success and throws otherwise, so it never returns
            ' False; ByRef has no effect because the parameter is never reassigned.
            Try

                ' The Contains checks make column setup run only once per table; a column already
                ' present under one of these names keeps its existing type.
                If Not DataRow.Table.Columns.Contains("Datum") Then DataRow.Table.Columns.Add("Datum", GetType(Date))

                If Not DataRow.Table.Columns.Contains("Verwendungszweck") Then DataRow.Table.Columns.Add("Verwendungszweck", GetType(String))

                If Not DataRow.Table.Columns.Contains("Betrag") Then DataRow.Table.Columns.Add("Betrag", GetType(Decimal))

                If Not DataRow.Table.Columns.Contains("Kategorie") Then DataRow.Table.Columns.Add("Kategorie", GetType(String))

                ' KategorieID is declared Integer, so ToBooking reads it back through CInt without
                ' any rounding.
                If Not DataRow.Table.Columns.Contains("KategorieID") Then DataRow.Table.Columns.Add("KategorieID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("Notiz") Then DataRow.Table.Columns.Add("Notiz", GetType(String))

                If Not DataRow.Table.Columns.Contains("Art") Then DataRow.Table.Columns.Add("Art", GetType(String))

                If Not DataRow.Table.Columns.Contains("UserID") Then DataRow.Table.Columns.Add("UserID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("UmbuchungID") Then DataRow.Table.Columns.Add("UmbuchungID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("isUmbuchung") Then DataRow.Table.Columns.Add("isUmbuchung", GetType(Boolean))

                If Not DataRow.Table.Columns.Contains("DokumentID") Then DataRow.Table.Columns.Add("DokumentID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("KontoID") Then DataRow.Table.Columns.Add("KontoID", GetType(Integer))

                If Not DataRow.Table.Columns.Contains("GegenkontoID") Then DataRow.Table.Columns.Add("GegenkontoID", GetType(Integer))

                ' IDLaufendes is the last ID column added; no "ID" column is ever created here.
                If Not DataRow.Table.Columns.Contains("IDLaufendes") Then DataRow.Table.Columns.Add("IDLaufendes", GetType(Integer))

                ' Byte column, so a Month outside 0–255 cannot be stored and the call fails.
                If Not DataRow.Table.Columns.Contains("Monat") Then DataRow.Table.Columns.Add("Monat", GetType(Byte))

                ' Typ is the last column added, so it ends the column order in every table this
                ' class builds.
                If Not DataRow.Table.Columns.Contains("Typ") Then DataRow.Table.Columns.Add("Typ", GetType(String))

                ' Column order in the table follows the Add calls above, not these assignments.
                DataRow("Datum") = Value.Date
                ' Writing a Nothing string into a String column is not handled specially here, so
                ' the outcome depends on DataRow's own behavior.
                DataRow("Verwendungszweck") = Value.Purpose
                DataRow("Betrag") = Value.Amount
                DataRow("KategorieID") = Value.CategoryID
                DataRow("Kategorie") = Value.Category
                DataRow("Notiz") = Value.Notice
                DataRow("Art") = Value.Kind
                DataRow("UserID") = Value.UserID
                DataRow("GegenkontoID") = Value.OffsetBankAccountID
                DataRow("UmbuchungID") = Value.OffsetBookingID
                ' A Boolean column value comes back through CBool in ToBooking as the same True or
                ' False.
                DataRow("isUmbuchung") = Value.IsOffsetBooking
                DataRow("DokumentID") = Value.DocumentID
                DataRow("KontoID") = Value.BankAccountID
                DataRow("IDLaufendes") = Value.RegularBookingID
                DataRow("Monat") = Value.Month
                DataRow("Typ") = Value.Type

                ' The row is modified in place through the reference that the caller already
                ' holds.
                Return True

            Catch ex As Exception
                ' The original error is kept as InnerException.
                Throw New Exception("Function[FillDataRow]", ex)
            End Try

        End Function

#End Region '  Sub

    End Class

End Namespace

#End Region ' FunctionConverterBooking
