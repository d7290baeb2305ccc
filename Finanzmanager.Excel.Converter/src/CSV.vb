''' <summary>
''' Builds the lines of a semicolon-separated CSV file inside a list of strings that the caller owns
''' and later writes out. The lines are a header row of column names, captions that are each
''' preceded by an empty line, and one line per data row. Columns named "id" in any letter case are
''' left out of both the header and the rows. Each method catches any exception, shows its message
''' in a message box and returns False instead of throwing. CreateMonthContent raises MonthCreated
''' once it has appended every row of a table.
''' </summary>
Class CSV
    Private Property CSVForEachYear As Boolean

    Public Sub New(ByVal FürJedesJahrEineCSV As Boolean)
        CSVForEachYear = FürJedesJahrEineCSV
    End Sub

    Public Function CreateTableHeaders(ByRef CurrentContent As List(Of String), ByVal DtTable As DataTable) As Boolean
        Try
            Dim strTempString As String = ""
            For Each DtColumn As DataColumn In DtTable.Columns
                If DtColumn.ColumnName.ToLower = "id" Then
                    Continue For
                End If
                strTempString &= DtColumn.ColumnName.ToString & ";"
            Next
            ' Drops the trailing separator, so columns a, b, id give "a;b;" and then "a;b". If no
            ' column remains, the length passed to Left is -1, which throws; the method then
            ' returns False.
            strTempString = Left(strTempString, Len(strTempString) - 1)

            CurrentContent.Add(strTempString)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Public Function CreateCaption(ByRef CurrentContent As List(Of String), ByVal CaptionText As String) As Boolean
        Try
            CurrentContent.Add("")
            ' The leading separator puts the caption text in the second column, below an empty
            ' line that separates it from the previous block.
            CurrentContent.Add(";" & CaptionText)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Public Function CreateMonthContent(ByRef CurrentContent As List(Of String), ByVal DtTable As DataTable) As Boolean
        Try
            For Each DtRow As DataRow In DtTable.Rows
                Dim strTempString As String = ""
                For Each DtColumn As DataColumn In DtTable.Columns
                    If DtColumn.ColumnName.ToLower = "id" Then
                        Continue For
                    End If
                    ' Line breaks inside a value become spaces so that each row stays on one
                    ' CSV line. A value containing a semicolon is enclosed in double quotes.
                    Dim strValue As String = DtRow(DtColumn).ToString.Replace(vbNewLine, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                    ' Embedded double quotes are doubled only when a semicolon forces quoting, so
                    ' a;"b is written as "a;""b".
                    If strValue.Contains(";") Then strValue = """" & strValue.Replace("""", """""") & """"
                    strTempString &= strValue & ";"
                Next
                strTempString = Left(strTempString, Len(strTempString) - 1)

                CurrentContent.Add(strTempString)

            Next
            ' Raised once per table, after all of its rows are added. Main forwards it as
            ' MonthCreationSuccessful.
            RaiseEvent MonthCreated()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    Public Event MonthCreated()
End Class
