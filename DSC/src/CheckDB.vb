' Normalizes the "Monat" column of each year table to month numbers. CheckDatabase delegates to
' PrüfeMonatsSpalte. That method reads each table returned by GetYearTables through
' ITable.ReadTable, turns each non-numeric month text into a date, and writes the month number
' back row by row through UpdateLine, keyed on ID. Parse failures and unread tables are shown in
' message boxes rather than returned.
Imports Contracts.Database

Public Class CheckDB
    Implements IDatabaseChecker

    Public Function CheckDatabase(ConnectionString As String) As Boolean Implements IDatabaseChecker.CheckDatabase

        If Not PrüfeMonatsSpalte(ConnectionString) Then
            Return False
        End If


        Return True
    End Function

    Private Function PrüfeMonatsSpalte(Connection As String) As Boolean

        Dim DB As New Database.Database
        Dim TB As ITable = New Database.Table

        Dim ds As System.Data.DataSet


        For Each Tab As ITable.Table In DB.GetYearTables(Connection)

            ds = TB.ReadTable(Connection, "Select * From " + Tab.Name)

            If ds.Tables.Count > 0 Then

                Dim dt As System.Data.DataTable = ds.Tables(0)
                For Each dr As System.Data.DataRow In dt.Rows
                    ' A row with a null ID keeps id 0, so its update is issued with Where "ID=0".
                    Dim id As Integer = 0

                    If Not IsNothing(dr.Item("ID")) AndAlso Not dr.Item("ID").GetType.Equals(GetType(DBNull)) Then
                        id = dr.Item("ID")
                    End If

                    If Not IsNothing(dr.Item("Monat")) AndAlso Not dr.Item("Monat").GetType.Equals(GetType(DBNull)) Then
                        ' Values that are already numeric are left unchanged.
                        If Not IsNumeric(dr.Item("Monat")) Then

                            Dim strMonat As String = String.Empty
                            Try
                                ' The text becomes the month part of a date string. For example,
                                ' "Mar" becomes "Mar/1/2000"; if the current culture parses that,
                                ' the month is March and "3" is written back.
                                strMonat = dr.Item("Monat") & "/1/2000"
                                Dim dt1 As Date = CDate(strMonat)

                                If IsDate(dt1) Then
                                    Dim lstUpdate As List(Of ITable.UpdateValues) = New List(Of ITable.UpdateValues)
                                    Dim updatevalues As New ITable.UpdateValues

                                    With updatevalues
                                        .Content.Add(New ITable.UpdateValues.Values With {.Column = "Monat", .NewValue = dt1.Month.ToString})
                                        ' Each row gets its own one-entry update list, applied
                                        ' immediately.
                                        .Where = "ID=" & id
                                    End With

                                    lstUpdate.Add(updatevalues)

                                    TB.UpdateLine(Connection, New ITable.Table With {.Name = Tab.Name}, lstUpdate)


                                End If

                            Catch ex As Exception
                                ' The row is skipped and the loop continues with the next row.
                                MsgBox("Fehler beim Umwandeln des Wertes " & strMonat & " in einen Datumswert." & vbNewLine & "Datensatznummer: " & id, MsgBoxStyle.Exclamation)
                            End Try

                        End If
                    End If
                Next


            Else
                ' Reached when ReadTable returns a DataSet with no tables.
                MsgBox("Das Jahr " & Tab.Name & " wurde nicht ausgelesen.")
            End If
        Next

        ' Problems found are only reported by message box, so this method returns True.
        Return True
    End Function
End Class
