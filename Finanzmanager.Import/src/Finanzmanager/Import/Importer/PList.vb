' Reads a property-list XML export of accounts and their transactions and replaces the caller's
' DataTable with one built from it. ParseFile walks the root array and treats each dict as an
' account whose Transactions key leads to a list of transaction dicts. GetValueByName resolves
' each key to the element that follows it. Values are collected into the private Account and
' Transaction classes, then ConvertAccountToDataTable flattens them into rows. Any exception is
' shown in a message box and rethrown.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace Finanzmanager.Import.Importer
    Public Class PList
        ''' <summary>
        ''' Values is reassigned to a newly built table, so any rows the caller passed in are
        ''' discarded.
        ''' </summary>
        Public Function ParseFile(ByVal File As String, ByRef Values As DataTable) As Boolean
            Try

                Dim doc As XDocument
                Dim node As XElement

                Dim settings As New XmlReaderSettings
                ' DTD declarations are parsed, but with no resolver, external DTDs or entities are
                ' not fetched. Ignoring whitespace makes each key's next node its value element.
                settings.DtdProcessing = DtdProcessing.Parse
                settings.XmlResolver = Nothing
                settings.IgnoreWhitespace = True
                Using reader As XmlReader = XmlReader.Create(File, settings)
                    doc = XDocument.Load(reader)
                End Using
                ' Only the first array under the root is read. Without one, node is Nothing and
                ' the loop below throws into the catch.
                node = doc.Root.Element("array")
                Dim Accounts As New List(Of Account)

                For Each dict As XElement In node.Elements("dict")
                    Dim Account As Account = GetAccountInfo(dict)
                    Dim Inhalt As XElement = GetValueByName(dict, "Transactions")

                    ' Accounts without a Transactions key are skipped and never reach the table.
                    If IsNothing(Inhalt) Then
                        Continue For
                    Else
                        For Each Transaction As XElement In Inhalt.Elements("dict")
                            Dim T As New Transaction
                            With T
                                If Not IsNothing(GetValueByName(Transaction, "Amount")) Then
                                    Dim xValue As XElement = GetValueByName(Transaction, "Amount")
                                    If Not IsNothing(xValue.Value) Then
                                        ' The amount is read with the invariant culture, so "-12.50"
                                        ' reads as -12.5 whatever the current culture is.
                                        ' A non-numeric value leaves Amount at 0.
                                        Dim parsedAmount As Decimal
                                        If Decimal.TryParse(xValue.Value, NumberStyles.Float, CultureInfo.InvariantCulture, parsedAmount) Then .Amount = parsedAmount
                                    End If
                                End If
                                If Not IsNothing(GetValueByName(Transaction, "Category")) Then .Category = GetValueByName(Transaction, "Category").Value
                                If Not IsNothing(GetValueByName(Transaction, "Memo")) Then .Memo = GetValueByName(Transaction, "Memo").Value
                                If Not IsNothing(GetValueByName(Transaction, "Payee")) Then .Payee = GetValueByName(Transaction, "Payee").Value
                                If Not IsNothing(GetValueByName(Transaction, "Date")) Then
                                    Dim xValue As XElement = GetValueByName(Transaction, "Date")
                                    If Not IsNothing(xValue.Value) Then
                                        ' Dates that IsDate accepts under the current culture are
                                        ' stored as short-date strings. Other dates leave Date
                                        ' empty, which later becomes DBNull.
                                        If IsDate(xValue.Value) Then .Date = CDate(xValue.Value).ToShortDateString
                                    End If
                                End If
                                If Not IsNothing(GetValueByName(Transaction, "TranID")) Then .TranID = GetValueByName(Transaction, "TranID").Value
                            End With
                            Account.Transactions.Add(T)
                        Next
                        Accounts.Add(Account)
                    End If
                Next

                Values = ConvertAccountToDataTable(Accounts)
                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Reads the value element after each key whose text is exactly Name, compared
        ''' case-sensitively, unlike GetValueByName. Errors are swallowed, and a partly filled
        ''' Account is returned.
        ''' </summary>
        Private Function GetAccountInfo(ByVal XAccount As XElement) As Account
            Dim Account As New Account
            Try
                For Each Item As XElement In XAccount.Elements("key")
                    If Item.Value = "Name" Then
                        Dim XValue As XElement = CType(Item.NextNode, XElement)
                        If Not IsNothing(XValue) Then Account.Name = XValue.Value
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Account
        End Function
        ''' <summary>
        ''' Scans the direct key children of XNode, compares their text with KeyName
        ''' case-insensitively, and returns the element right after the first match, following the
        ''' plist key/value pairing. It returns Nothing when no key matches, when the matching key
        ''' is the last node, or when the next node is not an element and the cast throws.
        ''' </summary>
        Private Function GetValueByName(ByVal XNode As XElement, ByVal KeyName As String) As XElement
            Try
                For Each Item As XElement In XNode.Elements("key")
                    Dim Value As String = Item.Value
                    If UCase(Value) = UCase(KeyName) Then
                        Dim xValue As XElement = CType(Item.NextNode, XElement)
                        Return xValue
                    End If
                Next
            Catch ex As Exception
                Return Nothing
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Builds a table with the columns ID, Verwendungszweck, Kategorie, Datum, Art, Betrag,
        ''' Notiz and Status. It then adds one row per transaction of every account, in account
        ''' order. ID is always 0 and Status is never set, so it stays DBNull. With no accounts, the
        ''' table has its columns but no rows.
        ''' </summary>
        Private Function ConvertAccountToDataTable(ByVal Accounts As List(Of Account)) As DataTable
            Dim myReturnValue As New DataTable
            Try
                With myReturnValue.Columns

                    'Datenfelder für die Transaktion erzeugen
                    Dim DCid As New DataColumn
                    With DCid
                        .ColumnName = "ID"
                        .DataType = GetType(Integer)
                    End With

                    .Add(DCid)

                    Dim DCZweck As New DataColumn
                    With DCZweck
                        .ColumnName = "Verwendungszweck"
                        .DataType = GetType(String)
                    End With

                    .Add(DCZweck)

                    Dim DCKat As New DataColumn
                    With DCKat
                        .ColumnName = "Kategorie"
                        .DataType = GetType(String)
                    End With

                    .Add(DCKat)

                    Dim DCDatum As New DataColumn
                    With DCDatum
                        .ColumnName = "Datum"
                        .DataType = GetType(DateTime)
                    End With

                    .Add(DCDatum)

                    Dim DCArt As New DataColumn
                    With DCArt
                        .ColumnName = "Art"
                        .DataType = GetType(String)
                    End With

                    .Add(DCArt)

                    Dim DCBetrag As New DataColumn
                    With DCBetrag
                        .ColumnName = "Betrag"
                        .DataType = GetType(Decimal)
                    End With

                    .Add(DCBetrag)

                    Dim DCNotiz As New DataColumn
                    With DCNotiz
                        .ColumnName = "Notiz"
                        .DataType = GetType(String)
                    End With

                    .Add(DCNotiz)

                    Dim DCStatus As New DataColumn
                    With DCStatus
                        .ColumnName = "Status"
                        .DataType = GetType(String)
                    End With

                    .Add(DCStatus)

                End With

                For Each Account As Account In Accounts
                    'Transaktionen als Datenzeilen anfügen. Jede Transaktion ist eine Datenzeile.
                    For Each Transaktion As Transaction In Account.Transactions
                        Dim Row As DataRow = myReturnValue.NewRow
                        Row.Item("ID") = 0
                        ' The payee is written to the Verwendungszweck column.
                        Row.Item("Verwendungszweck") = Transaktion.Payee
                        Row.Item("Kategorie") = Transaktion.Category
                        ' Assigning the date string converts it to DateTime. An empty string
                        ' leaves the date empty.
                        Row.Item("Datum") = If(String.IsNullOrEmpty(Transaktion.Date), CObj(DBNull.Value), Transaktion.Date)
                        ' The sign goes into Art and the magnitude into Betrag. An Amount of -12.5
                        ' gives Betrag 12.5 and Ausgabe, while 0 or a positive amount gives
                        ' Einnahmen.
                        Row.Item("Betrag") = Math.Abs(Transaktion.Amount)
                        Row.Item("Notiz") = Transaktion.Memo
                        Row.Item("Art") = If(Transaktion.Amount < 0, My.Resources.Ausgabe, My.Resources.Einnahmen)
                        myReturnValue.Rows.Add(Row)
                    Next

                Next

            Catch ex As Exception
                Throw ex
            End Try
            Return myReturnValue
        End Function

        ''' <summary>
        ''' Holds one transaction as read from the file. Date is kept as a short-date string, so an
        ''' empty string can mark a missing date.
        ''' </summary>
        Private Class Transaction
            Public Property Amount As Decimal = 0
            Public Property Category As String = String.Empty
            Public Property [Date] As String = String.Empty
            Public Property Memo As String = String.Empty
            Public Property Payee As String = String.Empty
            Public Property TranID As String = String.Empty

        End Class
        ''' <summary>
        ''' Groups the transactions of one plist account dict, and each instance gets its own
        ''' Transactions list.
        ''' </summary>
        Private Class Account
            Public Sub New()

            End Sub
            Public Property Name As String = String.Empty
            Public Transactions As New List(Of Transaction)

        End Class
    End Class
End Namespace
