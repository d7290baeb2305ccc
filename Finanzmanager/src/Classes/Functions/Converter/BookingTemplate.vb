' Converts booking templates between Model.BookingTemplate objects and DataTables whose columns
' have German names. Both ToDataTable overloads create an empty table, append a blank row and pass
' it to FillDataRow. FillDataRow adds any column the row's table still lacks and then writes the
' values, so the first row builds the schema and later rows reuse it. ToBookingTemplate goes the
' other way: it reads each row and falls back to 0, an empty string or False for any column that
' is absent or DBNull. Every method wraps a failure in a new Exception that names the function and
' keeps the original as InnerException.
Namespace Finanzmanager.Classes.Functions.Converter
    Public Class BookingTemplate

#Region "Public Function"

        ''' <summary>
        ''' Returns a one-row table whose columns are created by FillDataRow after the row has
        ''' already been added, which DataTable permits.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Value As Model.BookingTemplate) As DataTable

            Try
                Dim R As DataRow
                Dim dt As New DataTable

                ' The row must belong to the table before FillDataRow runs, because FillDataRow
                ' reaches the table only through DataRow.Table to add the columns.
                R = dt.NewRow
                dt.Rows.Add(R)

                FillDataRow(Value, R)

                Return dt
            Catch ex As Exception
                ' A Nothing Value fails inside FillDataRow and arrives here already wrapped, so
                ' the caller sees two layers of wrapping around the original error.
                Throw New Exception("Function[ToDataTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' For an empty list the loop never runs, so the result has neither rows nor columns.
        ''' Otherwise the first template defines the columns and each later call finds them present.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Values As List(Of Model.BookingTemplate)) As DataTable

            Try
                Dim dt As New DataTable
                Dim R As DataRow

                For Each Value As Model.BookingTemplate In Values
                    R = dt.NewRow
                    dt.Rows.Add(R)

                    FillDataRow(Value, R)
                Next

                Return dt
            Catch ex As Exception
                Throw New Exception("Function[ToDataTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' Produces one template per row, even when the table has none of the expected columns; in
        ''' that case every field of each template holds its fallback value.
        ''' </summary>
        Public Shared Function ToBookingTemplate(ByVal Values As DataTable) As List(Of Model.BookingTemplate)

            Try
                Dim retVal As New List(Of Model.BookingTemplate)
                Dim Value As Model.BookingTemplate

                For Each Dr As DataRow In Values.Rows
                    Value = New Model.BookingTemplate

                    With Value
                        ' Each field checks that the column exists before indexing it, because
                        ' reading a missing column would throw. Tables made by ToDataTable have no
                        ' ID column, so templates read back from them get ID 0.
                        .ID = If(Values.Columns.Contains("ID") AndAlso Not TypeOf Dr("ID") Is DBNull, CInt(Dr("ID")), 0)

                        .Description = If(Values.Columns.Contains("Bezeichnung") AndAlso Not TypeOf Dr("Bezeichnung") Is DBNull, Dr("Bezeichnung").ToString, "")
                        .Purpose = If(Values.Columns.Contains("Verwendungszweck") AndAlso Not TypeOf Dr("Verwendungszweck") Is DBNull, Dr("Verwendungszweck").ToString, "")
                        ' CDec and CInt parse text using the current culture. A text value that
                        ' does not parse throws and is rethrown wrapped by the Catch below.
                        .Amount = If(Values.Columns.Contains("Betrag") AndAlso Not TypeOf Dr("Betrag") Is DBNull, CDec(Dr("Betrag")), 0)
                        .Notice = If(Values.Columns.Contains("Notiz") AndAlso Not TypeOf Dr("Notiz") Is DBNull, Dr("Notiz").ToString, "")
                        .Kind = If(Values.Columns.Contains("Art") AndAlso Not TypeOf Dr("Art") Is DBNull, Dr("Art").ToString, "")
                        .Category = If(Values.Columns.Contains("Kategorie") AndAlso Not TypeOf Dr("Kategorie") Is DBNull, Dr("Kategorie").ToString, "")
                        .CategoryID = If(Values.Columns.Contains("KategorieID") AndAlso Not TypeOf Dr("KategorieID") Is DBNull, CInt(Dr("KategorieID")), 0)
                        .UserID = If(Values.Columns.Contains("UserID") AndAlso Not TypeOf Dr("UserID") Is DBNull, CInt(Dr("UserID")), 0)
                        .BankAccountID = If(Values.Columns.Contains("KontoID") AndAlso Not TypeOf Dr("KontoID") Is DBNull, CInt(Dr("KontoID")), 0)
                        ' CBool gives True for a Boolean True, for any nonzero number, or for text
                        ' that parses as True or as a nonzero number.
                        .IsOffsetBooking = If(Values.Columns.Contains("isUmbuchung") AndAlso Not TypeOf Dr("isUmbuchung") Is DBNull, CBool(Dr("isUmbuchung")), False)
                        .OffsetBookingID = If(Values.Columns.Contains("UmbuchungID") AndAlso Not TypeOf Dr("UmbuchungID") Is DBNull, CInt(Dr("UmbuchungID")), 0)
                        .OffsetBankAccountID = If(Values.Columns.Contains("GegenkontoID") AndAlso Not TypeOf Dr("GegenkontoID") Is DBNull, CInt(Dr("GegenkontoID")), 0)
                    End With

                    retVal.Add(Value)
                Next

                Return retVal
            Catch ex As Exception
                Throw New Exception("Function [ToBooking]", ex)
            End Try

        End Function

#End Region

#Region "Private Function"

        ''' <summary>
        ''' Makes sure the row's table has all thirteen columns, then copies every template field
        ''' into the row. It returns True or throws, never False.
        ''' </summary>
        Private Shared Function FillDataRow(ByVal Value As Model.BookingTemplate, ByRef DataRow As DataRow) As Boolean

            Try
                ' The checks run in a fixed order, which sets the column order of a newly built
                ' table. A column that already exists with another type is left as it is, and the
                ' assignment below must then convert to that type.
                If DataRow.Table.Columns.Contains("Bezeichnung") = False Then
                    DataRow.Table.Columns.Add("Bezeichnung", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Verwendungszweck") = False Then
                    DataRow.Table.Columns.Add("Verwendungszweck", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Betrag") = False Then
                    DataRow.Table.Columns.Add("Betrag", GetType(Decimal))
                End If

                If DataRow.Table.Columns.Contains("Notiz") = False Then
                    DataRow.Table.Columns.Add("Notiz", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Art") = False Then
                    DataRow.Table.Columns.Add("Art", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Kategorie") = False Then
                    DataRow.Table.Columns.Add("Kategorie", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("KategorieID") = False Then
                    DataRow.Table.Columns.Add("KategorieID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("UserID") = False Then
                    DataRow.Table.Columns.Add("UserID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("KontoID") = False Then
                    DataRow.Table.Columns.Add("KontoID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("isUmbuchung") = False Then
                    DataRow.Table.Columns.Add("isUmbuchung", GetType(Boolean))
                End If

                If DataRow.Table.Columns.Contains("UmbuchungID") = False Then
                    DataRow.Table.Columns.Add("UmbuchungID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("GegenkontoID") = False Then
                    DataRow.Table.Columns.Add("GegenkontoID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("Typ") = False Then
                    DataRow.Table.Columns.Add("Typ", GetType(String))
                End If

                DataRow("Bezeichnung") = Value.Description
                DataRow("Verwendungszweck") = Value.Purpose
                DataRow("Betrag") = Value.Amount
                DataRow("Notiz") = Value.Notice
                DataRow("Art") = Value.Kind
                DataRow("Kategorie") = Value.Category
                DataRow("KategorieID") = Value.CategoryID
                DataRow("UserID") = Value.UserID
                DataRow("KontoID") = Value.BankAccountID
                DataRow("isUmbuchung") = Value.IsOffsetBooking
                DataRow("UmbuchungID") = Value.OffsetBookingID
                DataRow("GegenkontoID") = Value.OffsetBankAccountID
                ' Typ is written here but ToBookingTemplate does not read it, so Type is not
                ' restored by a round trip through this class.
                DataRow("Typ") = Value.Type

                Return True
            Catch ex As Exception
                Throw New Exception("Function[FillDataRow]", ex)
            End Try

        End Function

#End Region

    End Class
End Namespace
