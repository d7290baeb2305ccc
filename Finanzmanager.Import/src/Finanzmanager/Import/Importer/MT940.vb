' Reads a bank statement text file in MT940 layout and appends one row per booking to a DataTable
' supplied by the caller. ParseFile loads all lines. BlöckeAuslesen cuts them into statement
' blocks at each :62F: line, UmsatzBlöcke splits those blocks into one line list per :61: booking,
' and ParseUmsätze turns each list into a row. The table must already have the columns ID,
' Verwendungszweck, Datum, Art, Betrag, Notiz and Status. When a helper returns False the run
' stops with False, and rows already added stay in the table.
Imports System.IO
Imports System.Text

Namespace Finanzmanager.Import.Importer
    Public Class MT940
        ''' <summary>
        ''' Returns True when every block was handled and False when a helper reported a failure.
        ''' Any other exception is shown in a message box and then rethrown to the caller. Values is
        ''' appended to, not replaced.
        ''' </summary>
        Public Function ParseFile(ByVal File As String, ByRef Values As DataTable) As Boolean
            Try
                ' Einlesen der gesamten Datei
                Dim fsDatei As New FileStream(File, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim sr As StreamReader
                Dim sInhalt As String
                ' Encoding.Default decodes with the system's default code page. Closing sr in the
                ' Finally also closes fsDatei.
                sr = New StreamReader(fsDatei, Encoding.Default)

                ' Inhalt aus der Datei auslesen und in eine List from string hinzufügen.
                Dim DatenListe As New List(Of String)
                Try
                    While sr.Peek <> -1

                        sInhalt = sr.ReadLine()
                        DatenListe.Add(sInhalt)

                    End While
                Finally
                    sr.Close()
                End Try

                ' MT940 Auslesen
                Dim Blöcke As New Hashtable
                ' An empty file leaves Blöcke empty, so no rows are added and the method still
                ' returns True.
                If DatenListe.Count > 0 Then
                    If Not BlöckeAuslesen(DatenListe, Blöcke) Then Return False
                End If

                ' UmsatzBlöcke numbers new keys on from the dictionary's current count, so
                ' bookings from all statement blocks share one running key sequence.
                Dim UmsatzBlocks As New Dictionary(Of Integer, List(Of String))
                For Each Block In Blöcke.Keys
                    If Not UmsatzBlöcke(Blöcke(Block), UmsatzBlocks) Then Return False
                Next

                For Each Block In UmsatzBlocks.Keys
                    ' A statement block without any :61: line leaves an empty list behind, and
                    ' that list is skipped here.
                    If UmsatzBlocks(Block).Count > 0 Then
                        If Not ParseUmsätze(UmsatzBlocks(Block), Values) Then Return False
                    End If
                Next

                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Collects the non-empty lines before each :62F: line (compared case-insensitively) into a
        ''' list stored under key 0, 1, 2 and so on. The :62F: line itself is not kept, and lines
        ''' after the last :62F: are never stored, so a file without any :62F: yields no blocks.
        ''' Errors are shown in a message box and reported as False.
        ''' </summary>
        Private Function BlöckeAuslesen(ByVal Inhalt As List(Of String), ByRef Blöcke As Hashtable) As Boolean
            Try
                Dim Block As New List(Of String)
                Dim z As Integer = 0
                For Each Zeile In Inhalt
                    If Left(Zeile, 5).ToUpper = ":62F:" Then
                        Blöcke.Add(z, Block)
                        Block = New List(Of String)
                        z += 1
                    Else
                        If Not Zeile = "" Then Block.Add(Zeile)
                    End If
                Next
                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Splits one statement block into bookings. Every :61: line opens a new list and the lines
        ''' that follow join it, while lines before the first :61: are dropped. For example, a block
        ''' holding :20:, :61:A, :86:B, :61:C adds two lists, [:61:A, :86:B] and [:61:C]. Any error
        ''' returns False without a message.
        ''' </summary>
        Private Function UmsatzBlöcke(ByVal Block As List(Of String), ByRef CompleteList As Dictionary(Of Integer, List(Of String))) As Boolean
            Try
                Dim Umsatz As List(Of String) = New List(Of String)
                Dim m As Integer = CompleteList.Keys.Count
                CompleteList.Add(m, Umsatz)
                Dim isUmsatz As Boolean = False
                For Each Zeile In Block
                    Select Case Left(Zeile, 4)
                        Case ":61:"
                            isUmsatz = True
                            ' The list registered before the loop is reused for the first :61:
                            ' line, so only later :61: lines need a new entry.
                            If Umsatz.Count > 0 Then
                                Umsatz = New List(Of String)
                                m += 1
                                CompleteList.Add(m, Umsatz)
                            End If
                            Umsatz.Add(Zeile)
                        Case ":62F:"
                            isUmsatz = False
                        Case Else
                            If isUmsatz Then
                                Umsatz.Add(Zeile)
                            End If

                    End Select
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Turns one booking's lines into a row in Umsätze. The first pass groups the :61: line
        ''' with its :86: line and appends every later line to the :86: text, so wrapped note text
        ''' becomes one string; lines between :61: and :86: are ignored. The second pass takes date,
        ''' kind and amount from :61:, and note and purpose from :86:. A failing field sets Status
        ''' to Fehler and parsing goes on. Other errors show a message box and return False.
        ''' </summary>
        Private Function ParseUmsätze(ByVal Block As List(Of String), ByRef Umsätze As DataTable) As Boolean
            Try
                Dim Zeile As New Hashtable
                Dim z As Integer = 0
                Dim Lines As New Hashtable
                Dim isUmsatz As Boolean = False
                Dim UmsatzBlock As New List(Of String)
                For Each l In Block
                    Try
                        Select Case Left(l, 4)
                            Case ":61:"
                                ' Lists from UmsatzBlöcke start with their only :61: line, so this
                                ' branch stores nothing for them and the group is added after the
                                ' loop instead.
                                If Not IsNothing(UmsatzBlock) And UmsatzBlock.Count > 0 Then
                                    Lines.Add(z, UmsatzBlock)
                                    z += 1
                                End If
                                UmsatzBlock = New List(Of String)
                                UmsatzBlock.Add(l)
                            Case ":86:"
                                isUmsatz = True
                                UmsatzBlock.Add(l)
                            Case Else
                                If isUmsatz Then
                                    ' Item(1) is the :86: line. Removing it and adding the joined
                                    ' text keeps it as the second entry, because the list holds
                                    ' just those two items.
                                    Dim strOben As String = UmsatzBlock.Item(1).ToString & l
                                    UmsatzBlock.RemoveAt(1)
                                    UmsatzBlock.Add(strOben)

                                End If
                        End Select
                    Catch ex As Exception
                        ' A failing line, such as continuation text when there is no entry at
                        ' index 1, drops the lines gathered so far for this booking.
                        UmsatzBlock = New List(Of String)
                        isUmsatz = False

                    End Try
                Next
                ' The last group is stored only when none was stored inside the loop. For the
                ' single-booking lists from UmsatzBlöcke, that is always the case.
                If Lines.Count = 0 Then
                    Lines.Add(z, UmsatzBlock)
                End If
                z = 0
                For Each i As Integer In Lines.Keys
                    Dim Line As List(Of String) = CType(Lines.Item(i), List(Of String))
                    For Each dZeile As String In Line
                        Select Case Left(dZeile, 4)
                            Case ":61:"
                                Zeile = New Hashtable
                                Zeile.Add("Status", "")
                                Try
                                    ' Characters 5 to 10 hold the date as YYMMDD. For
                                    ' :61:230115..., sDate is 230115, which gives year 2023, month
                                    ' 1 and day 15. The century is always taken as 20. An invalid
                                    ' date sets Status to Fehler and uses today's date.
                                    Dim sDate As String = Mid(dZeile, 5, 6)
                                    Dim dYear As Integer = CInt("20" & Mid(sDate, 1, 2))
                                    Dim dMonth As Integer = CInt(Mid(sDate, 3, 2))
                                    Dim dDay As Integer = CInt(Mid(sDate, 5, 6))
                                    Zeile.Add("Datum", New DateTime(dYear, dMonth, dDay).ToShortDateString.ToString)
                                Catch ex As Exception
                                    Zeile("Status") = "Fehler"
                                    Zeile.Add("Datum", Now.ToShortDateString.ToString)
                                End Try
                                Try
                                    ' This test runs on the line up to the first N, before the
                                    ' debit and credit checks. Marks RC or RD there get Fehler
                                    ' and no Betrag.
                                    Dim sKopf As String = Left(dZeile, InStr(dZeile.ToUpper, "N")).ToUpper
                                    If (InStr(sKopf, "RC") <> 0) OrElse (InStr(sKopf, "RD") <> 0) Then
                                        Zeile("Status") = "Fehler"
                                        Zeile.Add("Art", "Error")
                                    ElseIf InStr(dZeile, "DR") <> 0 Then
                                        Zeile.Add("Art", My.Resources.Ausgabe)
                                        ' The amount is the text between DR and the first N. In
                                        ' :61:2301150115DR12,50NTRF, DR starts at 15 and N is at
                                        ' 22, so Mid takes DR12,50 and the result is 12,50. If the
                                        ' line has no N, the negative length makes Mid throw, and
                                        ' the catch marks the row as Fehler.
                                        Zeile.Add("Betrag", Mid(dZeile, InStr(dZeile.ToUpper, "DR"), InStr(dZeile.ToUpper, "N") - InStr(dZeile.ToUpper, "DR")).Replace("DR", ""))
                                    ElseIf InStr(dZeile, "CR") <> 0 Then
                                        Zeile.Add("Art", My.Resources.Einnahmen)
                                        Zeile.Add("Betrag", Mid(dZeile, InStr(dZeile.ToUpper, "CR"), InStr(dZeile.ToUpper, "N") - InStr(dZeile.ToUpper, "CR")).Replace("CR", ""))
                                    Else
                                        Zeile("Status") = "Fehler"
                                        Zeile.Add("Art", "Error")
                                    End If
                                Catch ex As Exception
                                    Zeile("Status") = "Fehler"
                                    Zeile.Add("Art", "Error")
                                End Try

                            Case ":86:"
                                Try
                                    Dim Notiz As String = ""
                                    If InStr(dZeile.ToUpper, "?20") <> 0 Then
                                        ' Notiz is the text after ?20 up to the first ?30, with
                                        ' ?21 turned into a space. For ?20Miete?21Januar?30 the
                                        ' note reads Miete Januar. When ?30 is missing, Left gets
                                        ' length -1 and throws, so Notiz becomes Error and Status
                                        ' becomes Fehler.
                                        Notiz = Mid(dZeile, InStr(dZeile.ToUpper, "?20")).Replace("?20", "")
                                        Notiz = Left(Notiz, InStr(Notiz.ToUpper, "?30") - 1).Replace("?21", " ")
                                        ' &H16 equals 22, so each marker from ?22 to ?29 is
                                        ' replaced by a line break.
                                        For a As Byte = &H16 To 29
                                            Notiz = Notiz.Replace("?" & a, vbCrLf)
                                        Next
                                    End If
                                    Zeile.Add("Notiz", Notiz)
                                Catch ex As Exception
                                    Zeile("Status") = "Fehler"
                                    Zeile.Add("Notiz", "Error")
                                End Try
                                Try
                                    If InStr(dZeile.ToUpper, "?32") <> 0 Then
                                        ' The purpose is the text after ?32 with ?33 removed, cut
                                        ' at the next question mark. For ?32Stadtwerke?33Nord?34
                                        ' it yields StadtwerkeNord.
                                        Dim Verwendungszweck As String = Mid(dZeile, InStr(dZeile, "?32")).Replace("?32", "")
                                        Verwendungszweck = Verwendungszweck.Replace("?33", "")
                                        Dim xV() As String = Verwendungszweck.Split("?"c)
                                        Zeile.Add("Verwendungszweck", xV(0))
                                    Else
                                        Zeile.Add("Verwendungszweck", "")
                                    End If
                                Catch ex As Exception
                                    Zeile("Status") = "Fehler"
                                    Zeile.Add("Verwendungszweck", "Error")
                                End Try


                        End Select
                    Next
                    ' Zeile stays an empty table when no :61: line survived the first pass, and
                    ' then no row is written.
                    If (Not IsNothing(Zeile)) And (Not Zeile.Count = 0) Then

                        Dim Row As DataRow = Umsätze.NewRow
                        ' IDs continue from the rows already in the table, so they stay sequential
                        ' across calls.
                        Row.Item("ID") = Umsätze.Rows.Count + 1
                        Row.Item("Verwendungszweck") = CType(Zeile.Item("Verwendungszweck"), String)
                        ' Datum round-trips through ToShortDateString and CDate, and both use the
                        ' current culture.
                        Row.Item("Datum") = CDate(Zeile.Item("Datum"))
                        Row.Item("Art") = CType(Zeile.Item("Art"), String)
                        ' Betrag holds text such as 12,50 and is converted with the current
                        ' culture. A Zeile without Betrag, as in the Error cases, converts to 0.
                        Row.Item("Betrag") = CType(Zeile.Item("Betrag"), Decimal)
                        Row.Item("Notiz") = CType(Zeile.Item("Notiz"), String)
                        Row.Item("Status") = CType(Zeile.Item("Status"), String)
                        Umsätze.Rows.Add(Row)

                    End If
                Next

                Return True
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Return False
            End Try
        End Function
    End Class
End Namespace
