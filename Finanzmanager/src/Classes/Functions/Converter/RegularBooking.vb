' Maps bookings that carry interval, start-date and end-date fields between Model.RegularBooking
' and the shapes used elsewhere in the program. ToUpdateValue packs each field into a column/value
' pair under a caller-supplied Where text, producing an ITable.UpdateValues. The ToDataTable
' overloads and FillDataRow build tables the same lazy way as the template converter: the first
' row creates the schema, and each row receives every field. ToRegularBooking reads one DataRow by
' walking its table's columns and matching names without regard to case. It skips columns it does
' not know, and a field whose column is absent keeps the value a new model object starts with.
Namespace Finanzmanager.Classes.Functions.Converter
    Public Class RegularBooking

#Region "Public Function"

        ''' <summary>
        ''' Where is stored exactly as given, including the empty default. The nineteen pairs carry
        ''' every field that ToRegularBooking maps except ID and RegularBookingID.
        ''' </summary>
        Public Shared Function ToUpdateValue(ByVal Values As Model.RegularBooking, Optional ByVal Where As String = "") As Contracts.Database.ITable.UpdateValues

            Try
                Dim retVal As New Contracts.Database.ITable.UpdateValues

                retVal.Where = Where

                With retVal.Content
                    ' These column names are the same strings FillDataRow and ToRegularBooking
                    ' use, so renaming a column means changing it in all three places. Each pair
                    ' holds the model value unchanged, and Amount, for example, is not rounded
                    ' here.
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Purpose, .Column = "Verwendungszweck"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Amount, .Column = "Betrag"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Kind, .Column = "Art"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Notice, .Column = "Notiz"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.UserID, .Column = "UserID"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Category, .Column = "Kategorie"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.CategoryID, .Column = "KategorieID"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.ReverseBook, .Column = "ReverseBook"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.Intervall, .Column = "Intervall"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.IntervallDate, .Column = "IntervallDate"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.IsIntervall, .Column = "IsIntervall"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.StartDate, .Column = "StartDate"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.EndDate, .Column = "EndDate"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.BankAccountID, .Column = "KontoID"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.DocumentID, .Column = "DokumentID"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.IsOpenEnd, .Column = "IsOpenEnd"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.IsOffsetBooking, .Column = "isUmbuchung"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.OffsetBookingID, .Column = "UmbuchungID"})
                    .Add(New Contracts.Database.ITable.UpdateValues.Values With {.NewValue = Values.OffsetBankAccountID, .Column = "GegenkontoID"})
                End With

                Return retVal
            Catch ex As Exception
                ' A Nothing model fails on the first property read and reaches the caller as the
                ' inner exception of this wrapper.
                Throw New Exception("Function[ToUpdateValue]", ex)
            End Try

        End Function

        ''' <summary>
        ''' For an empty list this returns a table with no rows and no columns. Otherwise the first
        ''' booking defines the nineteen columns and each later FillDataRow call finds them already
        ''' present.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Values As List(Of Model.RegularBooking)) As DataTable

            Try
                Dim dt As New DataTable
                Dim R As DataRow

                For Each Value As Model.RegularBooking In Values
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
        ''' Adds the blank row first so that FillDataRow can reach the table through DataRow.Table,
        ''' add the columns and fill the row.
        ''' </summary>
        Public Shared Function ToDataTable(ByVal Value As Model.RegularBooking) As DataTable

            Try
                Dim R As DataRow
                Dim dt As New DataTable

                R = dt.NewRow
                dt.Rows.Add(R)

                FillDataRow(Value, R)

                Return dt
            Catch ex As Exception
                Throw New Exception("Function[ToDataTable]", ex)
            End Try

        End Function

        ''' <summary>
        ''' Reads one row into a new model. A Nothing row is rejected with its own exception, which
        ''' is raised inside the Try and therefore reaches the caller wrapped by CreateNewException,
        ''' like every other failure here.
        ''' </summary>
        Public Shared Function ToRegularBooking(ByVal DataRow As DataRow) As Model.RegularBooking

            Try
                Dim retVal As New Model.RegularBooking

                If IsNothing(DataRow) = True Then
                    Throw New Exception("DataRow is nothing!")
                End If

                With retVal
                    ' Walking the table's columns, rather than looking names up, means an absent
                    ' column costs nothing. ColumnName.ToLower is compared with LCase of each
                    ' name, so "betrag", "Betrag" and "BETRAG" all match the same case.
                    For Each Column As DataColumn In DataRow.Table.Columns
                        Select Case Column.ColumnName.ToLower
                            Case LCase("ID")
                                ' DBNull is detected by comparing the value's runtime type. The
                                ' same column value fills both ID and RegularBookingID, giving 0
                                ' for DBNull.
                                .ID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))
                                .RegularBookingID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("Betrag")
                                ' The amount passes through text to be cut to two decimals. A
                                ' stored 12.3456 becomes the string "12.35" under format f2 and is
                                ' parsed back as 12.35. CStr, String.Format and CDec all use the
                                ' current culture, so the decimal separator stays consistent.
                                .Amount = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), Decimal.Zero, CDec(String.Format("{0:f2}", CDec(CStr(DataRow(Column))))))

                            Case LCase("Art")
                                .Kind = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), "", CStr(DataRow(Column)))

                            Case LCase("Verwendungszweck")
                                .Purpose = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), "", CStr(DataRow(Column)))

                            Case LCase("Kategorie")
                                .Category = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), "", CStr(DataRow(Column)))

                            Case LCase("KategorieID")
                                .CategoryID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("Notiz")
                                .Notice = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), "", CStr(DataRow(Column)))

                            Case LCase("UserID")
                                .UserID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("ReverseBook")
                                ' Convert.ToBoolean accepts text only as "True" or "False" in any
                                ' letter case, and treats a nonzero number as True. DBNull gives
                                ' False.
                                .ReverseBook = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)) = False AndAlso Convert.ToBoolean(DataRow(Column)), True, False)

                            Case LCase("Intervall")
                                ' CByte throws for values outside 0 to 255 and rounds fractional
                                ' numbers. DBNull gives 0.
                                .Intervall = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)) = False, CByte(DataRow(Column)), 0)

                            Case LCase("IntervallDate")
                                ' IntervallDate stays text and is not parsed, and DBNull becomes
                                ' an empty string.
                                .IntervallDate = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), "", CStr(DataRow(Column)))

                            Case LCase("IsIntervall")
                                .IsIntervall = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)) = False AndAlso Convert.ToBoolean(DataRow(Column)), True, False)

                            Case LCase("StartDate")
                                ' A DBNull start date becomes Now, the local time at the moment of
                                ' the call, so two reads of the same row can yield different
                                ' dates. EndDate below follows the same rule.
                                .StartDate = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), Now, CDate(DataRow(Column)))

                            Case LCase("EndDate")
                                .EndDate = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), Now, CDate(DataRow(Column)))

                            Case LCase("KontoID")
                                .BankAccountID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("DokumentID")
                                .DocumentID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("IsOpenEnd")
                                ' CBool, unlike Convert.ToBoolean above, also accepts numeric
                                ' text, so "1" gives True and "0" gives False.
                                .IsOpenEnd = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)) = False AndAlso CBool(DataRow(Column)), True, False)

                            Case LCase("isUmbuchung")
                                .IsOffsetBooking = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)) = False AndAlso CBool(DataRow(Column)), True, False)

                            Case LCase("UmbuchungID")
                                ' A missing or DBNull offset booking ID reads as 0, as does the
                                ' offset bank account ID below.
                                .OffsetBookingID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))

                            Case LCase("GegenkontoID")
                                .OffsetBankAccountID = If(DataRow(Column).GetType.IsEquivalentTo(GetType(DBNull)), 0, CInt(DataRow(Column)))
                        End Select
                    Next
                End With

                Return retVal
            Catch ex As Exception
                Throw CreateNewException("Function [ToRegularBooking]", ex)
            End Try

        End Function

#End Region

#Region "Private Function"

        ''' <summary>
        ''' Adds any of the nineteen columns the row's table lacks, in a fixed order that sets the
        ''' column order of a new table, then copies every field. It returns True or throws.
        ''' </summary>
        Private Shared Function FillDataRow(ByVal Value As Model.RegularBooking, ByRef DataRow As DataRow) As Boolean

            Try
                If DataRow.Table.Columns.Contains("Verwendungszweck") = False Then
                    DataRow.Table.Columns.Add("Verwendungszweck", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Betrag") = False Then
                    DataRow.Table.Columns.Add("Betrag", GetType(Decimal))
                End If

                If DataRow.Table.Columns.Contains("Art") = False Then
                    DataRow.Table.Columns.Add("Art", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("Notiz") = False Then
                    DataRow.Table.Columns.Add("Notiz", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("UserID") = False Then
                    DataRow.Table.Columns.Add("UserID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("Kategorie") = False Then
                    DataRow.Table.Columns.Add("Kategorie", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("KategorieID") = False Then
                    DataRow.Table.Columns.Add("KategorieID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("ReverseBook") = False Then
                    DataRow.Table.Columns.Add("ReverseBook", GetType(Boolean))
                End If

                If DataRow.Table.Columns.Contains("Intervall") = False Then
                    ' This column is typed as Enums.IntervallTypes, while ToRegularBooking reads
                    ' the same column back through CByte.
                    DataRow.Table.Columns.Add("Intervall", GetType(Enums.IntervallTypes))
                End If

                If DataRow.Table.Columns.Contains("IntervallDate") = False Then
                    DataRow.Table.Columns.Add("IntervallDate", GetType(String))
                End If

                If DataRow.Table.Columns.Contains("IsIntervall") = False Then
                    DataRow.Table.Columns.Add("IsIntervall", GetType(Boolean))
                End If

                If DataRow.Table.Columns.Contains("StartDate") = False Then
                    ' StartDate and EndDate are Date columns, so they hold the model's dates as
                    ' values, whereas IntervallDate above is plain text.
                    DataRow.Table.Columns.Add("StartDate", GetType(Date))
                End If

                If DataRow.Table.Columns.Contains("EndDate") = False Then
                    DataRow.Table.Columns.Add("EndDate", GetType(Date))
                End If

                If DataRow.Table.Columns.Contains("KontoID") = False Then
                    DataRow.Table.Columns.Add("KontoID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("DokumentID") = False Then
                    DataRow.Table.Columns.Add("DokumentID", GetType(Integer))
                End If

                If DataRow.Table.Columns.Contains("IsOpenEnd") = False Then
                    DataRow.Table.Columns.Add("IsOpenEnd", GetType(Boolean))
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

                ' The assignments run in a different order from the column creation, which does
                ' not matter because every column exists by now. No ID column is written, so
                ' ToRegularBooking reading such a table leaves ID and RegularBookingID at their
                ' initial values.
                DataRow("Verwendungszweck") = Value.Purpose
                DataRow("GegenkontoID") = Value.OffsetBankAccountID
                DataRow("UmbuchungID") = Value.OffsetBookingID
                DataRow("isUmbuchung") = Value.IsOffsetBooking
                DataRow("IsOpenEnd") = Value.IsOpenEnd
                DataRow("DokumentID") = Value.DocumentID
                DataRow("KontoID") = Value.BankAccountID
                ' EndDate is written whatever IsOpenEnd holds.
                DataRow("EndDate") = Value.EndDate
                DataRow("StartDate") = Value.StartDate
                DataRow("IsIntervall") = Value.IsIntervall
                DataRow("IntervallDate") = Value.IntervallDate
                DataRow("Intervall") = Value.Intervall
                DataRow("ReverseBook") = Value.ReverseBook
                DataRow("KategorieID") = Value.CategoryID
                DataRow("Kategorie") = Value.Category
                DataRow("UserID") = Value.UserID
                DataRow("Notiz") = Value.Notice
                DataRow("Art") = Value.Kind
                ' Amount is stored exactly as the model holds it. Only ToRegularBooking cuts
                ' amounts to two decimals.
                DataRow("Betrag") = Value.Amount

                Return True
            Catch ex As Exception
                Throw New Exception("Function[FillDataRow]", ex)
            End Try

        End Function

#End Region

    End Class
End Namespace
