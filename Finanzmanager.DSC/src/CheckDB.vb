''' <summary>
''' Repairs the Monat column of every table whose name is numeric, treating each as a year table.
''' CheckDatabase delegates to PrüfeMonatsSpalte, which reads each such table row by row. Any
''' non-numeric Monat value is parsed as a date, and its month number is written back through an
''' update keyed on the row's ID. Conversion failures and unreadable tables only show message boxes,
''' so the result is still True.
''' </summary>
Public Class CheckDB
  Implements Contracts.Database.IDatabaseChecker

  Public Function CheckDatabase(ConnectionString As String) As Boolean Implements Contracts.Database.IDatabaseChecker.CheckDatabase
     ' PrüfeMonatsSpalte returns True on every path that finishes, so False is never returned here
     ' as shown.
     If PrüfeMonatsSpalte(ConnectionString) = False Then Return False

    Return True
  End Function

#Region " Monatsspalte"

  Private Function PrüfeMonatsSpalte(Connection As String) As Boolean
    Dim db As New Finanzmanager.Database.Database
    Dim table As Contracts.Database.ITable = New Finanzmanager.Database.Table
    For Each jb As Contracts.Publictypes.Database.Table In db.GetAllTables(Connection, False).Where(Function(t) IsNumeric(t.Name))
      'auf die Jahrestabelle prüfen
      Dim data As System.Data.DataSet = table.ReadTable(Connection, "Select * From " & jb.Name)
      If data.Tables.Count > 0 Then
        Dim tb As System.Data.DataTable = data.Tables(0)
        'die Werte in der MOnatsspalte prüfen
        For Each r As System.Data.DataRow In tb.Rows
          Dim id As Integer = 0
          ' ID stays 0 when the cell is null or DBNull, and the update's where clause then reads
          ' "ID=0".
          If IsNothing(r("ID")) = False AndAlso Not r("ID").GetType.Equals(GetType(DBNull)) Then
            id = r("ID")
          End If
          ' Only non-empty, non-numeric values are touched; numeric months such as "3" are left as
          ' they are.
          If IsNothing(r("Monat")) = False AndAlso Not r("Monat").GetType.Equals(GetType(DBNull)) AndAlso IsNumeric(r("Monat")) = False Then
            'hier kann was nicht stimmen und versuchen wir mal zu reparieren
            Dim sDate As String = String.Empty
            Try
              ' For example, "Mar" becomes "Mar/1/2000"; if the culture parses it as a date, Monat
              ' is rewritten as "3".
              sDate = r("Monat") & "/1/2000"
              Dim d As Date = sDate
              ' d is already a Date, so a failed conversion has thrown on the previous line and
              ' lands in Catch.
              If IsDate(d) Then
                Dim list As New List(Of Contracts.Publictypes.Database.UpdateValue)
                Dim u As New Contracts.Publictypes.Database.UpdateValue
                With u
                  With .Content
                    Dim g As New Contracts.Publictypes.Database.UpdateValue.Value
                    g.Column = "Monat"
                    g.NewValue = d.Month.ToString
                    .Add(g)
                  End With
                  .Where = "ID=" & id
                End With
                list.Add(u)
                'Und der Update für den Monatswert
                table.UpdateLine(Connection, New Contracts.Publictypes.Database.Table With {.Name = jb.Name}, list)
              End If
            Catch ex As Exception
              MsgBox("Fehler beim Umwandeln des Wertes " & sDate & " in einen Datumswert." & vbNewLine & "Datensatznummer: " & id, MsgBoxStyle.Exclamation)
            End Try

          End If
        Next
      Else
        ' An empty result set skips the table; the remaining tables are still checked.
        MsgBox("Das Jahr " & jb.Name & " wurde nicht ausgelesen.")
      End If
    Next
    Return True
  End Function

#End Region
End Class
