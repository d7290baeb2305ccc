' Reads, filters, inserts, updates and deletes rows of the Buchungen table through the ITable
' instance given to the constructor, and converts result tables into Booking lists with
' Converter.Booking. Year and month lookups go through GetFullContentYear, which loads one
' calendar year ordered by date. The GetYearContent and GetMonthContent overloads then filter that
' list in memory by year, month and user IDs, or filter a list the caller already loaded so the
' query is not repeated. GetAll, Find, FindAll and GetFullContentYear wrap failures with
' CreateNewException, most other queries rethrow unchanged, and the CRUD methods report the error
' and return False.
Imports Finanzmanager.Contracts.Database
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Model
Namespace Finanzmanager.Controller.Database.Content
    ''' <summary>
    ''' Keeps no connection of its own: every call takes the connection string and passes it to the
    ''' ITable instance together with the SQL text or the target table name.
    ''' </summary>
    Public Class Bookings
        Implements IDisposable

        Sub New(TableManagement As ITable)
            TableManager = TableManagement
        End Sub

#Region "Properties"
        ''' <summary>
        ''' Set once by the constructor and used by every database call; Dispose below does nothing
        ''' with it.
        ''' </summary>
        Private Property TableManager As ITable
#End Region
#Region "Functions"
        ''' <summary>
        ''' Get all content from database
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAll(ConnectionString As String) As List(Of Booking)
            Try
                ' Reads every booking sorted ascending by date and converts only the first table
                ' of the returned DataSet.
                Dim ds = TableManager.ReadTable(ConnectionString, "Select * From Buchungen Order By [Datum] ASC ")
                Return Converter.Booking.ToBooking(ds.Tables(0))
            Catch ex As Exception
                ' The wrapper adds the method name, so the caller can see which query failed.
                Throw CreateNewException("Function [GetAll]", ex)
            End Try
        End Function
        ''' <summary>
        ''' Fetch a content from database for a complete year
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetYearContent(ConnectionString As String, Year As String) As List(Of Booking)
            Try
                ' Here no in-memory filter follows, because the date range in the SQL of
                ' GetFullContentYear already limits the rows to Year.
                Return GetFullContentYear(ConnectionString, Year)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Fetch a content from database for a complete year for each User
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetYearContent(ConnectionString As String, Year As String, User As User, Optional SourceValues As List(Of Booking) = Nothing) As List(Of Booking)
            Try
                ' If the caller passes an already loaded list, the database is not queried and
                ' ConnectionString goes unused.
                Dim Jahreswerte = If(IsNothing(SourceValues), GetFullContentYear(ConnectionString, Year), SourceValues)
                ' The Year check also narrows a caller-supplied list that spans several years,
                ' because each booking's Year is compared with the Year argument.
                Return Jahreswerte.FindAll(Function(item) item.UserID = User.ID AndAlso item.Year = Year)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetch a content from database for a complete year for each User
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetYearContent(ConnectionString As String, Year As String, User As List(Of User), Optional JahresWerte As List(Of Booking) = Nothing) As List(Of Booking)
            Try
                Dim Jahreswerte_Local = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Year), JahresWerte)

                ' The user IDs are collected first so the predicate only checks a plain integer
                ' list; an empty User list matches nothing and gives an empty result.
                Dim lst_Users As New List(Of Integer)
                For Each U In User
                    lst_Users.Add(U.ID)
                Next
                ' Example: for users 1 and 3 and Year "2020", a booking of user 2, or one dated
                ' 2019 in a supplied list, is dropped.
                Return Jahreswerte_Local.FindAll(Function(item) lst_Users.Contains(item.UserID) AndAlso item.Year = Year)
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Fetch a content from database for a month
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMonthContent(ConnectionString As String, Year As String, Monat As Byte, Optional JahresWerte As List(Of Booking) = Nothing) As List(Of Booking)
            Try
                Dim Jahreswerte_Local = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Year), JahresWerte)
                ' Filters only by month and year, so the bookings of all users in that month are
                ' kept.
                Dim MonthValues As List(Of Booking) = Jahreswerte_Local.FindAll(Function(item) item.Month = Monat AndAlso item.Year = Year)
                Return MonthValues
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetch a content from database for a month
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMonthContent(ConnectionString As String, Year As String, Month As Byte, User As User, Optional SourceValues As List(Of Booking) = Nothing) As List(Of Booking)
            Try
                Dim JahresWerte = If(IsNothing(SourceValues), GetFullContentYear(ConnectionString, Year), SourceValues)
                Dim MonthValues As List(Of Booking) = JahresWerte.FindAll(Function(item) item.Month = Month AndAlso item.Year = Year)
                ' The user filter runs on the month result; doing it in two steps gives the same
                ' result as one combined condition.
                Return MonthValues.FindAll(Function(item) item.UserID = User.ID)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetch a content from database for a Month
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMonthContent(ConnectionString As String, Year As String, Month As Byte, User As List(Of User), Optional SourceValues As List(Of Booking) = Nothing) As List(Of Booking)
            Try

                ' Same source choice as the other overloads: either a supplied list or a fresh
                ' year query.
                Dim JahresWerte = If(IsNothing(SourceValues), GetFullContentYear(ConnectionString, Year), SourceValues)
                Dim MonthValues As List(Of Booking)
                Dim lst_Users As New List(Of Integer)
                For Each U In User
                    lst_Users.Add(U.ID)
                Next
                MonthValues = JahresWerte.FindAll(Function(item) item.Month = Month AndAlso item.Year = Year)
                ' Keeps the month bookings of any of the listed users; an empty user list returns
                ' an empty list.
                Return MonthValues.FindAll(Function(item) lst_Users.Contains(item.UserID))
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Fetch a content from database for a Month
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Year"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetMonthContent(ConnectionString As String, Year As String, Month As List(Of Byte), User As List(Of User), Optional JahresWerte As List(Of Booking) = Nothing) As List(Of Booking)
            Try
                Dim JahresWerte_Local = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Year), JahresWerte)
                Dim MonthValues As List(Of Booking)
                Dim lst_Users As New List(Of Integer)
                For Each U In User
                    lst_Users.Add(U.ID)
                Next
                ' Because Month is a list, several months match at once, for example {1, 2, 3} for
                ' the first three months; an empty month list matches nothing.
                MonthValues = JahresWerte_Local.FindAll(Function(item) Month.Contains(item.Month) AndAlso item.Year = Year)
                Return MonthValues.FindAll(Function(item) lst_Users.Contains(item.UserID))
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Get all years for Selector in "Datenansicht"
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetAllYears(ConnectionString As String) As List(Of String)
            Try
                Dim YearList As New List(Of String)
                ' The current year is added first, so the list has at least one entry even when no
                ' booking exists yet.
                YearList.Add(CStr(Now.Year))
                ' Assigning the function name here means the loop below adds to the same list that
                ' is finally returned.
                GetAllYears = YearList
                ' Grouping by the year of Datum gives one row per distinct year that has bookings.
                Dim ds As DataSet = TableManager.ReadTable(ConnectionString, "Select Year([Datum]) From Buchungen GROUP BY YEAR([Datum])")
                If ds.Tables.Count > 0 AndAlso Not IsNothing(ds.Tables(0)) Then
                    For Each Row As DataRow In ds.Tables(0).Rows
                        ' Null and non-numeric values are skipped, and so is the current year
                        ' already added, so no year appears twice.
                        If Not IsNothing(Row.Item(0)) AndAlso IsNumeric(Row.Item(0)) AndAlso Not GetAllYears.Contains(CStr(Row.Item(0))) Then
                            GetAllYears.Add(CStr(Row.Item(0)))
                        End If
                    Next
                End If
                ' The years are sorted as strings with Comparer.ICStringIgnoreCase, not as
                ' numbers.
                GetAllYears.Sort(New Comparer.ICStringIgnoreCase)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' A Month can only be changed, if content was booked before
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Month"></param>
        ''' <param name="Year"></param>
        ''' <param name="UserId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MonthHasBooking(ConnectionString As String, Month As String, Year As String, UserId As Integer) As Boolean
            ' These conversions sit outside the Try, so a non-numeric Month or Year throws to the
            ' caller instead of returning False.
            Dim DateTime_start As New DateTime(CInt(Year), CInt(Month), 1)
            ' DaysInMonth gives the last day, so Month "2" with Year "2024" yields 29 February and
            ' Month "4" yields 30 April.
            Dim DateTime_end As New DateTime(CInt(Year), CInt(Month), DateTime.DaysInMonth(CInt(Year), CInt(Month)))
            ' The bounds go between # delimiters in the format built by GetDateInUSFormat, and
            ' BETWEEN includes both the first and the last day.
            Dim StrSql As String = "Select ID From Buchungen WHERE [Datum] BETWEEN #" & GetDateInUSFormat(DateTime_start, True) & "# AND #" & GetDateInUSFormat(DateTime_end, True) & "# AND UserID='" & UserId & "'"
            Try
                Dim DS = TableManager.ReadTable(ConnectionString, StrSql)
                Dim DT = DS.Tables(0)
                ' Any matching row counts as a booking; the selected IDs are not read.
                If DT.Rows.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' A failed query is passed to the global handler and treated as no booking, so the
                ' caller cannot tell it from an empty month.
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Search first Booking inside Database equals set Column-Value
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="ColumnName"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Find(ConnectionString As String, ColumnName As String, Value As Object) As Booking
            Try
                ' A Nothing Value fails already in Value.ToString; the Catch wraps that exception
                ' in the same way as the explicit empty check.
                If String.IsNullOrWhiteSpace(ColumnName) OrElse String.IsNullOrWhiteSpace(Value.ToString) Then Throw New Exception("[ColumnName] or [Value] empty!")

                ' ColumnName goes into square brackets as the column identifier, and the value is
                ' appended after the equals sign.
                Dim StrSql As String = "Select * From Buchungen WHERE [" & ColumnName & "]="
                ' Here a non-String value that IsNumeric accepts goes in unquoted. A String is
                ' always quoted, as in FindAll, so "42" is compared as the text '42'.
                If IsNumeric(Value) AndAlso Not TypeOf Value Is String Then
                    StrSql &= CStr(Value)
                Else
                    ' Single quotes are doubled, so the text it's becomes 'it''s' inside the SQL
                    ' literal.
                    StrSql &= "'" & CStr(Value).Replace("'", "''") & "'"
                End If
                Dim ds = TableManager.ReadTable(ConnectionString, StrSql)
                ' All matching rows are converted, but only the first one is returned.
                Dim lst As List(Of Booking) = Converter.Booking.ToBooking(ds.Tables(0))
                If lst.Count = 0 Then
                    ' No match returns Nothing instead of throwing, so callers must check for
                    ' Nothing.
                    Return Nothing
                Else
                    Return lst(0)
                End If
            Catch ex As Exception
                Throw CreateNewException("Function [Find]", ex)
            End Try

        End Function

        ''' <summary>
        ''' Search all Bookings inside Database equals set Column-Value
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="ColumnName"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FindAll(ConnectionString As String, ColumnName As String, Value As Object) As List(Of Booking)
            Try
                ' Same input check and literal quoting as Find, so a Nothing Value also ends in
                ' the Catch.
                If String.IsNullOrWhiteSpace(ColumnName) OrElse String.IsNullOrWhiteSpace(Value.ToString) Then Throw New Exception("[ColumnName] or [Value] empty!")

                Dim StrSql As String = "Select * From Buchungen WHERE [" & ColumnName & "]="
                If IsNumeric(Value) AndAlso Not TypeOf Value Is String Then
                    StrSql &= CStr(Value)
                Else
                    StrSql &= "'" & CStr(Value).Replace("'", "''") & "'"
                End If
                Dim ds = TableManager.ReadTable(ConnectionString, StrSql)
                ' Returns every converted match in the order the database delivers, because no
                ' Order By is set.
                Return Converter.Booking.ToBooking(ds.Tables(0))
            Catch ex As Exception
                Throw CreateNewException("Function [Find]", ex)
            End Try
        End Function

#Region "CRUD"
        ''' <summary>
        ''' Insert Booking contents into the database
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Month"></param>
        ''' <param name="Values"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function InsertInto(ConnectionString As String, Month As Byte, Values As List(Of Booking)) As Boolean
            Try
                ' Nothing and an empty list both count as success and do not touch the database.
                If IsNothing(Values) Then Return True
                If Values.Count <= 0 Then Return True
                ' Month is passed to the converter that builds the rows; if it yields no rows, the
                ' insert is skipped and True is still returned.
                Dim Tabelle As DataTable = Converter.Booking.ToMonthDataTable(Values, Month)
                If Tabelle.Rows.Count > 0 Then
                    ' No ID goes to InsertLine here, unlike the single-booking overload below,
                    ' which passes Value.ID.
                    TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Buchungen"}, Tabelle)
                End If
                Return True
            Catch ex As Exception
                ' On failure the user sees the message, the global handler gets the exception, and
                ' the caller only receives False.
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Insert a new content in Buchungen
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function InsertInto(ConnectionString As String, Month As Byte, Value As Booking) As Boolean
            Try
                ' A Nothing booking is treated as success without any database call.
                If IsNothing(Value) Then Return True
                Dim lst As New List(Of Booking)
                lst.Add(Value)
                Dim Table = Converter.Booking.ToMonthDataTable(lst, Month)
                If Table.Rows.Count > 0 Then
                    ' Value.ID is passed as an extra argument to InsertLine along with the one-row
                    ' table.
                    TableManager.InsertLine(ConnectionString, New ITable.Table With {.Name = "Buchungen"}, Table, Value.ID)
                End If
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Update a content in Buchungen
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Values"></param>
        ''' <param name="Where"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Update(ConnectionString As String, Values As Booking, Where As String) As Boolean
            Try
                ' As with the inserts, a Nothing booking returns True without updating anything.
                If IsNothing(Values) Then Return True
                Dim lst As New List(Of Booking)
                lst.Add(Values)
                ' Month is given as 0 here, while the insert paths pass the caller's month to the
                ' same converter.
                Dim Table = Converter.Booking.ToMonthDataTable(lst, 0)
                Dim VonList As New List(Of ITable.UpdateValues)
                For Each ZeileVon As DataRow In Table.Rows
                    Dim Zu As New ITable.UpdateValues
                    For Each Spaltenname As DataColumn In Table.Columns
                        With Zu
                            ' Each column of each converted row becomes one column/new-value pair,
                            ' so the update writes every column the converter produced.
                            .Content.Add(New ITable.UpdateValues.Values With {.Column = Spaltenname.ColumnName, .NewValue = ZeileVon.Item(Spaltenname)})
                            ' Every UpdateValues entry gets the same Where text; it is set inside
                            ' the column loop, but the value never changes.
                            .Where = Where
                        End With
                    Next
                    VonList.Add(Zu)
                Next
                ' If the converter produced no rows, nothing is sent to UpdateLine and True is
                ' still returned.
                If VonList.Count > 0 Then
                    TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "Buchungen"}, VonList)
                End If
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Update a content in Buchungen
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Values"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Update(ConnectionString As String, Values As List(Of ITable.UpdateValues)) As Boolean
            Try
                ' Nothing and an empty list both return True before UpdateLine is reached.
                If IsNothing(Values) Then Return True
                If Values.Count <= 0 Then Return True

                ' The prepared column/value pairs and their Where conditions are passed to
                ' UpdateLine unchanged.
                TableManager.UpdateLine(ConnectionString, New ITable.Table With {.Name = "Buchungen"}, Values)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Delete a content in Buchungen
        ''' </summary>
        ''' <param name="ConnectionString"></param>
        ''' <param name="Where"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Delete(ConnectionString As String, Where As String) As Boolean
            Try
                ' A blank Where returns True without deleting, so an empty condition removes no
                ' rows.
                If String.IsNullOrWhiteSpace(Where) Then Return True
                ' The Boolean from DeleteLine becomes this method's result, so a delete that fails
                ' without an exception also shows up as False.
                Return TableManager.DeleteLine(ConnectionString, New ITable.Table With {.Name = "Buchungen"}, Where)
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function
#End Region


#End Region
#Region "Private Functions"
        Private Function GetFullContentYear(ConnectionString As String, Year As String) As List(Of Booking)
            Try
                ' Covers 1 January through 31 December of Year; a non-numeric Year makes CInt
                ' throw, and the Catch below wraps that exception.
                Dim DateTime_from As New DateTime(CInt(Year), 1, 1)
                Dim DateTime_end As New DateTime(CInt(Year), 12, 31)

                ' Both dates are inclusive and the rows come back sorted by date, which the year
                ' and month filters above keep.
                Dim Dataset As DataSet = TableManager.ReadTable(ConnectionString, "Select * From Buchungen WHERE [Datum] BETWEEN #" & GetDateInUSFormat(DateTime_from, True) & "# AND #" & GetDateInUSFormat(DateTime_end, True) & "# Order By [Datum] ASC ")
                If Dataset.Tables.Count > 0 AndAlso Not IsNothing(Dataset.Tables(0)) Then
                    ' The result table is renamed to the year, for example "2023".
                    Dataset.Tables(0).TableName = Year
                End If

                ' If the DataSet holds no table, Tables(0) throws here and the exception is
                ' wrapped like any other failure.
                Return Converter.Booking.ToBooking(Dataset.Tables(0))

            Catch ex As Exception
                Throw CreateNewException("Function [GetFullContentYear]", ex)
            End Try

        End Function
#End Region

#Region "IDisposable Support"
        ''' <summary>
        ''' Set after the first Dispose call, so later calls skip the cleanup branch.
        ''' </summary>
        Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The disposing branch is empty because this class holds no resources to release.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            ' Keeps the standard dispose pattern; without a finalizer in this class it has no
            ' further effect.
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
