' Converts finance records between lists, DataTables and database update values, and provides WPF
' value converters for display. The record functions use reflection over the public properties of
' [Class].Record, matching names without regard to case, so a property is only transferred when
' its name matches a column or a requested name. Every Converter function rethrows any failure as
' a new Exception whose message names the function and whose inner exception is the original
' error. The binding converters turn values into currency text, short dates, month names and
' sizes, and map radio buttons to enum members; most of them catch errors and return a placeholder
' instead of throwing.
Imports System.Windows
Imports System.Windows.Data
Imports Contracts.Database
Imports ACB
Imports Finanzmanager.PrivateTypes

Namespace Finanzmanager.Funktionen
Public Class Converter
    ''' <summary>
    ''' Columns are created without a type, so each cell is stored as a String. Monat = 0 keeps each
    ''' record's own month; any other value is written into every row instead. For example, Monat =
    ''' 3 with a record month of 7 gives "3".
    ''' </summary>
    Public Shared Function RecordToMonthDataTable(ByVal Values As List(Of [Class].Record), Optional ByVal Monat As Byte = 0) As DataTable
        Try
            Dim tListe As New DataTable

            With tListe.Columns
                .Add(New DataColumn("Datum"))
                .Add(New DataColumn("Verwendungszweck"))
                .Add(New DataColumn("Betrag"))
                .Add(New DataColumn("Kategorie"))
                .Add(New DataColumn("KategorieID"))
                .Add(New DataColumn("Notiz"))
                .Add(New DataColumn("Art"))
                .Add(New DataColumn("Typ"))
                .Add(New DataColumn("UserID"))
                .Add(New DataColumn("Monat"))
            End With

            For Each tupel As [Class].Record In Values
                Dim trow As DataRow = tListe.NewRow()
                trow("Datum") = tupel.Datum
                trow("Verwendungszweck") = tupel.Verwendungszweck
                trow("Betrag") = tupel.Betrag
                trow("Kategorie") = tupel.Kategorie
                trow("KategorieID") = tupel.KategorieID
                trow("Notiz") = tupel.Notiz
                trow("Art") = tupel.Art
                trow("Typ") = tupel.Typ
                trow("UserID") = tupel.UserID
                trow("Monat") = If(Monat = 0, CStr(tupel.Monat), CStr(Monat))
                tListe.Rows.Add(trow)
            Next
            Return tListe
        Catch ex As Exception
            Throw New Exception("Function [RecordToMonthDataTable]", ex)
        End Try
    End Function

    ''' <summary>
    ''' For each row, every column is matched to the Record property of the same name, ignoring
    ''' case. Columns with no such property are ignored, and properties with no column keep the
    ''' values the Record constructor gives them.
    ''' </summary>
    Public Shared Function DataTableToRecord(ByVal Values As DataTable) As List(Of [Class].Record)
        Try
            Dim tListe As New List(Of [Class].Record)

            For Each drow As DataRow In Values.Rows
                Dim trecord As New [Class].Record()

                For Each dcol As DataColumn In Values.Columns
                    For Each tproperty As System.Reflection.PropertyInfo In GetType([Class].Record).GetProperties
                        If tproperty.Name.ToLower = dcol.ColumnName.ToLower Then

                            ' A DBNull cell is skipped, so that property keeps its default value
                            ' rather than failing in a conversion.
                            If drow(dcol).GetType().Equals(GetType(DBNull)) Then Continue For

                            Dim tvalue As Object = New Object

                            ' Byte, String, DateTime and Integer properties are converted with the
                            ' VB conversion functions, so a text cell such as "12" can fill an
                            ' Integer property. Any other property type gets the cell object
                            ' unchanged, and SetValue then needs that object to already be of the
                            ' property's type.
                            Select Case tproperty.PropertyType

                                Case GetType(Byte)
                                    tvalue = CByte(drow(dcol))
                                Case GetType(String)
                                    tvalue = CStr(drow(dcol))
                                Case GetType(DateTime)
                                    tvalue = CDate(drow(dcol))
                                Case GetType(Integer)
                                    tvalue = CInt(drow(dcol))
                                Case Else
                                    tvalue = drow(dcol)

                            End Select

                            tproperty.SetValue(trecord, tvalue, Nothing)

                            ' Searching stops once this column's property has been set.
                            Exit For
                        End If
                    Next
                Next

                tListe.Add(trecord)
            Next
            Return tListe
        Catch ex As Exception
            Throw New Exception("Function [DataTableToRecord]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a template table. Unlike RecordToMonthDataTable, it has no Datum or Monat column but
    ''' adds a Bezeichnung column; all columns are untyped.
    ''' </summary>
    Public Shared Function RecordToVorlageDataTable(ByVal Values As List(Of [Class].Record)) As DataTable
        Try
            Dim tListe As New DataTable

            With tListe.Columns
                .Add(New DataColumn("Verwendungszweck"))
                .Add(New DataColumn("Bezeichnung"))
                .Add(New DataColumn("Betrag"))
                .Add(New DataColumn("Kategorie"))
                .Add(New DataColumn("KategorieID"))
                .Add(New DataColumn("Notiz"))
                .Add(New DataColumn("Art"))
                .Add(New DataColumn("Typ"))
                .Add(New DataColumn("UserID"))
            End With

            For Each tupel As [Class].Record In Values
                Dim trow As DataRow = tListe.NewRow()
                ' A Bezeichnung that is empty, whitespace or Nothing falls back to the
                ' Verwendungszweck. For example, Bezeichnung "  " with Verwendungszweck "Miete"
                ' gives "Miete".
                trow("Bezeichnung") = If(String.IsNullOrWhiteSpace(tupel.Bezeichnung), tupel.Verwendungszweck, tupel.Bezeichnung)
                trow("Verwendungszweck") = tupel.Verwendungszweck
                trow("Betrag") = tupel.Betrag
                trow("Kategorie") = tupel.Kategorie
                trow("KategorieID") = tupel.KategorieID
                trow("Notiz") = tupel.Notiz
                trow("Art") = tupel.Art
                trow("Typ") = tupel.Typ
                trow("UserID") = tupel.UserID
                tListe.Rows.Add(trow)
            Next
            Return tListe
        Catch ex As Exception
            Throw New Exception("Function [RecordToVorlageDataTable]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one UpdateValues per record. Its Content holds a column/value pair for each Record
    ''' property whose name is in PropertiesToAdd, compared with StringListIgnoreCase. The pairs
    ''' follow the property order of GetProperties, not the list order, and use the property's own
    ''' spelling as the column name.
    ''' </summary>
    Public Shared Function RecordToUpdateValue(ByVal Values As List(Of [Class].Record), ByVal PropertiesToAdd As List(Of String), Optional ByVal Where As String = "") As List(Of Global.Contracts.Database.ITable.UpdateValues)
        Try
            Dim tListe As New List(Of Global.Contracts.Database.ITable.UpdateValues)

            For Each tupel As [Class].Record In Values
                Dim trow As New ITable.UpdateValues
                ' Every record gets the same Where text, so callers that need different conditions
                ' per record must use the single-record overload.
                trow.Where = Where
                With trow.Content
                    For Each tproperty As System.Reflection.PropertyInfo In GetType([Class].Record).GetProperties
                        If PropertiesToAdd.Contains(tproperty.Name, New Special.Comparer.StringListIgnoreCase()) Then
                            .Add(New ITable.UpdateValues.Values() With {.NewValue = tproperty.GetValue(tupel, Nothing), .Column = tproperty.Name})
                        End If
                    Next
                End With
                tListe.Add(trow)
            Next

            Return tListe
        Catch ex As Exception
            Throw New Exception("Function[RecordToUpdateValue]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Single-record form of the overload above, with the same matching and column naming.
    ''' </summary>
    Public Shared Function RecordToUpdateValue(ByVal Values As [Class].Record, ByVal PropertiesToAdd As List(Of String), Optional ByVal Where As String = "") As Global.Contracts.Database.ITable.UpdateValues
        Try
            Dim trow As New ITable.UpdateValues
            trow.Where = Where
            With trow.Content
                For Each tproperty As System.Reflection.PropertyInfo In GetType([Class].Record).GetProperties
                    If PropertiesToAdd.Contains(tproperty.Name, New Special.Comparer.StringListIgnoreCase()) Then
                        .Add(New ITable.UpdateValues.Values() With {.NewValue = tproperty.GetValue(Values, Nothing), .Column = tproperty.Name})
                    End If
                Next
            End With

            Return trow
        Catch ex As Exception
            Throw New Exception("Function[RecordToUpdateValue]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table. A typed column, using the property's type, is added for each name
    ''' in PropertiesToAdd that matches a property, in list order. Names with no matching property
    ''' are dropped.
    ''' </summary>
    Public Shared Function RecordToDataTable(ByVal Values As [Class].Record, ByVal PropertiesToAdd As List(Of String)) As DataTable
        Try
            Dim dTable As New DataTable
            ' The row is added before any columns exist. Columns added later extend the existing
            ' row, so the cell assignment below still works.
            Dim drow As DataRow = dTable.NewRow()
            dTable.Rows.Add(drow)
            For Each tname As String In PropertiesToAdd
                For Each tproperty As System.Reflection.PropertyInfo In GetType([Class].Record).GetProperties
                    If LCase(tname) = LCase(tproperty.Name) Then
                        ' The Contains check keeps a name that is repeated in PropertiesToAdd from
                        ' adding a second column; the cell is simply written again.
                        If Not dTable.Columns.Contains(tproperty.Name) Then dTable.Columns.Add(tproperty.Name, tproperty.PropertyType)
                        drow(tproperty.Name) = tproperty.GetValue(Values, Nothing)
                        Exit For
                    End If
                Next
            Next
            Return dTable
        Catch ex As Exception
            Throw New Exception("Function[RecordToDataTable]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Gives one row per record. Columns are created while the first record is processed, and later
    ''' records reuse them. An empty list returns a table with no columns and no rows.
    ''' </summary>
    Public Shared Function RecordToDataTable(ByVal Values As List(Of [Class].Record), ByVal PropertiesToAdd As List(Of String)) As DataTable
        Try
            Dim dTable As New DataTable
            For Each record As [Class].Record In Values
                Dim drow As DataRow = dTable.NewRow()
                dTable.Rows.Add(drow)
                For Each tname As String In PropertiesToAdd
                    For Each tproperty As System.Reflection.PropertyInfo In GetType([Class].Record).GetProperties
                        If LCase(tname) = LCase(tproperty.Name) Then
                            If Not dTable.Columns.Contains(tproperty.Name) Then dTable.Columns.Add(tproperty.Name, tproperty.PropertyType)
                            drow(tproperty.Name) = tproperty.GetValue(record, Nothing)
                            Exit For
                        End If
                    Next
                Next
            Next
            Return dTable
        Catch ex As Exception
            Throw New Exception("Function[RecordToDataTable]", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table with one column per key. Each column's type is the runtime type of
    ''' its value, except DateTime values, which go into a String column. Keys must be strings, and
    ''' a key holding Nothing fails on GetType, so the method throws. Column order follows the
    ''' Hashtable's enumeration order.
    ''' </summary>
    Public Shared Function HashTableToDataTable(ByVal Value As Hashtable) As DataTable
        Try
            Dim dTable As New DataTable
            Dim drow As DataRow = dTable.NewRow()
            dTable.Rows.Add(drow)
            For Each column As String In Value.Keys
                If Not dTable.Columns.Contains(column) Then
                    If Value(column).GetType = GetType(DateTime) Then
                        dTable.Columns.Add(column, GetType(String))
                    Else
                        dTable.Columns.Add(column, Value(column).GetType)
                    End If
                End If
                drow(column) = Value(column)
            Next
            Return dTable
        Catch ex As Exception
            Throw New Exception("Function[HashTableToDataTable]", ex)
        End Try
    End Function

End Class
''' <summary>
''' Numeric values are turned into text and then passed to FormatCurrency, which formats them with
''' the system's currency settings; the binding's culture argument is not used. Non-numeric input or
''' any error yields Nothing.
''' </summary>
Public Class ConvertToCurrency : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If Not IsNumeric(value) Then Return Nothing
            Dim dAmount As String = CStr(value)
            Return FormatCurrency(dAmount)
        Catch ex As Exception 'Fehler!
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Throws on every call, so this converter works only in one-way bindings.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New Exception("Not implemented!")
    End Function
End Class
Public Class ConvertToDate : Implements IValueConverter

    ''' <summary>
    ''' A date equal to DateTime.MinValue, which is the default of an unset DateTime, is shown as an
    ''' empty string. Other dates use the current culture's short date pattern. Input that cannot be
    ''' converted to a date also gives "".
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim DtmDate As DateTime = CDate(value)

            If DtmDate > DateTime.MinValue Then Return String.Format(Globalization.CultureInfo.CurrentCulture, "{0:d}", DtmDate)

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' If TryParse fails, date2 stays DateTime.MinValue, which Convert shows as empty again. A
    ''' Nothing value throws on ToString, because nothing here catches it.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim date2 As DateTime

        DateTime.TryParse(value.ToString(), date2)
        Return date2
    End Function
End Class
Public Class ConvertToMonthName : Implements IValueConverter

    ''' <summary>
    ''' The bound value is ignored. The month number comes from the ConverterParameter, and "Error"
    ''' is shown if it is missing or cannot be used.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Return Allgemeines.MonatsnummerToName(CByte(parameter))
        Catch ex As Exception
            Return "Error"
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New Exception("Not implemented!")
    End Function
End Class
Public Class ConvertHTMLColor
    ''' <summary>
    ''' ColorTranslator.FromHtml parses the text, and its ARGB bytes are copied into a WPF Color.
    ''' For example, "#FF0000" gives A 255, R 255, G 0, B 0. Text it cannot parse throws to the
    ''' caller.
    ''' </summary>
    Public Shared Function FromHTML(ByVal HexCode As String) As System.Windows.Media.Color
        Dim tcolor As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml(HexCode)
        Return New System.Windows.Media.Color() With {.A = tcolor.A, .B = tcolor.B, .R = tcolor.R, .G = tcolor.G}
    End Function
End Class
Public Class ConvertRdbIsCheckedEnum : Implements IValueConverter

    ''' <summary>
    ''' The parameter names an enum member, and the result is True only when the bound value equals
    ''' that member. For example, if the value is member B, parameter "B" gives True and "C" gives
    ''' False. A missing parameter or a value that is not a defined member gives UnsetValue; any
    ''' exception, such as a Nothing value, gives False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If IsNothing(parameter) Then Return DependencyProperty.UnsetValue
            If Not System.Enum.IsDefined(value.[GetType](), value) Then Return DependencyProperty.UnsetValue
            Dim checkValue As Object = System.Enum.Parse(value.[GetType](), parameter.ToString())
            If checkValue.Equals(value) Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            If IsNothing(parameter) Then Return DependencyProperty.UnsetValue
            ' A checked button writes back the member named by its parameter; an unchecked one
            ' leaves the source as it is.
            If False.Equals(value) Then Return Binding.DoNothing
            ' targetType is the enum type of the bound source property, so the parameter is parsed
            ' into that enum.
            Return System.Enum.Parse(targetType, parameter.ToString())
        Catch ex As Exception
            ' A parameter that names no member of the enum lands here and returns False rather
            ' than an enum value.
            Return False
        End Try
    End Function
End Class
Public Class ConvertByteToMB : Implements IValueConverter

    ''' <summary>
    ''' The value must convert to Double. Allgemeines.Get_Dateiinfo_MB is called with an empty first
    ''' argument and False, and any failure shows "Error!".
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Return Allgemeines.Get_Dateiinfo_MB("", CDbl(value), False)
        Catch ex As Exception
            Return "Error!"
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New Exception("Not supported!")
    End Function
End Class
Public Class ConvertPassordToBoolean : Implements IValueConverter

    ''' <summary>
    ''' True when the value's text contains at least one non-whitespace character. Nothing, empty
    ''' and whitespace-only values all give False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If String.IsNullOrWhiteSpace(CStr(value)) Then Return False
        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New Exception("Not supported!")
    End Function
End Class
End Namespace
