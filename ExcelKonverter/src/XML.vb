' Builds an Excel 2003 XML (SpreadsheetML) workbook file on disk and fills it step by step: the
' workbook shell with styles, then worksheets, a header row, month-title rows and data rows from
' DataTables. The file itself is the only shared state, since every public method loads it from
' Pfad, edits the tree and saves it again. Calls must follow the order CreateXML, CreateWorksheet,
' CreateTableHeaders, then CreateMonatsname and CreateEntries for each month. The last two share
' the row counter passed ByRef. Failures show a message box and come back as False rather than as
' an exception.
Imports System.Xml
Imports System.Xml.Linq

Class XML

    ''' <summary>
    ''' Signature of the MonthCreated event; it carries no arguments, so listeners learn only that a
    ''' block of entries was saved.
    ''' </summary>
    Public Delegate Sub MonthCreatedEventHandler()
    ''' <summary>
    ''' Raised only by CreateEntries, after the file has been saved with the new rows.
    ''' </summary>
    Public Event MonthCreated As MonthCreatedEventHandler

    Sub New()

    End Sub

    ''' <summary>
    ''' Writes a new workbook file holding the declaration, the Excel processing instruction,
    ''' document properties, window settings and the five named styles the other methods refer to by
    ''' ID. Any existing file at Pfad is overwritten by the save.
    ''' </summary>
    Public Function CreateXML(Pfad As String) As Boolean
        Try
            '########################
            Dim Sheets As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Workbook As XName = Sheets.GetName("Workbook")
            ' Names in this namespace become prefix declarations when used as attribute names, so
            ' html, ss, x and o end up as xmlns:html, xmlns:ss, xmlns:x and xmlns:o on the root.
            Dim opi As XNamespace = "http://www.w3.org/2000/xmlns/"
            Dim html As XName = opi.GetName("html")
            Dim ss As XName = opi.GetName("ss")
            Dim x As XName = opi.GetName("x")
            Dim excel As XNamespace = "urn:schemas-microsoft-com:office:excel"
            Dim o As XName = opi.GetName("o")
            Dim office As XNamespace = "urn:schemas-microsoft-com:office:office"
            ' A plain "xmlns" attribute in no namespace acts as the default namespace declaration;
            ' each element that carries it gets a value equal to its own namespace, so the element
            ' serializes without a prefix.
            Dim _def As XNamespace = XNamespace.Get("")
            Dim xmlns As XName = _def.GetName("xmlns")
            Dim DocumentProperties As XName = office.GetName("DocumentProperties")
            Dim Author As XName = office.GetName("Author")
            Dim LastAuthor As XName = office.GetName("LastAuthor")
            Dim Created As XName = office.GetName("Created")
            Dim Company As XName = office.GetName("Company")
            Dim Version As XName = office.GetName("Version")
            Dim ExcelWorkbook As XName = excel.GetName("ExcelWorkbook")
            Dim WindowHeight As XName = excel.GetName("WindowHeight")
            Dim WindowWidth As XName = excel.GetName("WindowWidth")
            Dim WindowTopX As XName = excel.GetName("WindowTopX")
            Dim WindowTopY As XName = excel.GetName("WindowTopY")
            Dim ProtectStructure As XName = excel.GetName("ProtectStructure")
            Dim ProtectWindows As XName = excel.GetName("ProtectWindows")

            Dim doc As New XDocument(New XDeclaration("1.0", Nothing, Nothing))

            ' The mso-application instruction comes before the root so that the file is recognised
            ' as an Excel sheet rather than generic XML.
            doc.Add(New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""))
            ' The root declares the spreadsheet namespace both as ss and as default, so
            ' descendants in that namespace are written unprefixed while ss: attributes stay
            ' valid.
            doc.Add(New XElement(Workbook, _
                                 New XAttribute(html, "http://www.w3.org/TR/REC-html40"), _
                                 CreateNamespaceAttribute(ss, Sheets), _
                                 CreateNamespaceAttribute(x, excel), _
                                 CreateNamespaceAttribute(o, office), _
                                 CreateNamespaceAttribute(xmlns, Sheets), _
                                 New XElement(DocumentProperties, _
                                              New XAttribute(xmlns, "urn:schemas-microsoft-com:office:office"), _
                                              New XElement(Author, Environment.UserName.ToString), _
                                              New XElement(LastAuthor, Environment.UserName.ToString), _
                                              New XElement(Created, Format(Now.ToUniversalTime, "yyyy-MM-ddTHH:mm:ssZ").ToString), _
                                              New XElement(Company, ""), _
                                              New XElement(Version, "11.9999")), _
                                New XElement(ExcelWorkbook, _
                                             New XAttribute(xmlns, "urn:schemas-microsoft-com:office:excel"), _
                                             New XElement(WindowHeight, "6600"), _
                                             New XElement(WindowWidth, "12255"), _
                                             New XElement(WindowTopX, "0"), _
                                             New XElement(WindowTopY, "60"), _
                                             New XElement(ProtectStructure, "False"), _
                                             New XElement(ProtectWindows, "False"))))


            'Style--Anfang ###################################################################################
            Dim bk As XElement = doc.Element(Workbook)
            Dim Styles As XName = Sheets.GetName("Styles")
            Dim Style As XName = Sheets.GetName("Style")
            Dim ID As XName = Sheets.GetName("ID")
            Dim Name As XName = Sheets.GetName("Name")
            Dim Alignment As XName = Sheets.GetName("Alignment")
            Dim Vertical As XName = Sheets.GetName("Vertical")
            Dim Borders As XName = Sheets.GetName("Borders")
            Dim Font As XName = Sheets.GetName("Font")
            Dim Interior As XName = Sheets.GetName("Interior")
            Dim NumberFormat As XName = Sheets.GetName("NumberFormat")
            Dim Protection As XName = Sheets.GetName("Protection")
            Dim Horizontal As XName = Sheets.GetName("Horizontal")
            ' Family lives in the excel namespace, so it serializes with the x prefix, unlike the
            ' other style attributes, which use ss.
            Dim Family As XName = excel.GetName("Family")
            Dim Bold As XName = Sheets.GetName("Bold")
            Dim Underline As XName = Sheets.GetName("Underline")
            Dim FormatAttribute As XName = Sheets.GetName("Format")

            ' The IDs Default, Überschrift, Monatsname, Datum and Währung are referenced as
            ' literal StyleID strings in the methods below; renaming one here without changing
            ' them leaves those cells pointing at a missing style.
            bk.Add(New XElement(Styles, _
                                New XElement(Style, _
                                             New XAttribute(ID, "Default"), _
                                             New XAttribute(Name, "Normal"), _
                                             New XElement(Alignment, _
                                                          New XAttribute(Vertical, "Bottom")), _
                                             New XElement(Borders), _
                                             New XElement(Font), _
                                             New XElement(Interior), _
                                             New XElement(NumberFormat), _
                                             New XElement(Protection)), _
                                New XElement(Style, _
                                             New XAttribute(ID, "Überschrift"), _
                                             New XElement(Alignment, _
                                                          New XAttribute(Horizontal, "Center"), _
                                                          New XAttribute(Vertical, "Bottom")), _
                                             New XElement(Font, _
                                                          New XAttribute(Family, "Swiss"), _
                                                          New XAttribute(Bold, "1"), _
                                                          New XAttribute(Underline, "Single"))), _
                                New XElement(Style, _
                                             New XAttribute(ID, "Monatsname"), _
                                             New XElement(Alignment, _
                                                          New XAttribute(Horizontal, "Center"), _
                                                          New XAttribute(Vertical, "Bottom")), _
                                             New XElement(Font, _
                                                          New XAttribute(Family, "Swiss"), _
                                                          New XAttribute(Bold, "1"))), _
                                New XElement(Style, _
                                             New XAttribute(ID, "Datum"), _
                                             New XElement(NumberFormat, _
                                                          New XAttribute(FormatAttribute, "Short Date"))), _
                                New XElement(Style, _
                                             New XAttribute(ID, "Währung"), _
                                             New XElement(NumberFormat, _
                                                          New XAttribute(FormatAttribute, "Currency")))))
            'Style--Ende ###################################################################################

            doc.Save(Pfad)

            Return True
        Catch ex As Exception
            ' Any failure while building or saving is reported to the user and turned into False,
            ' so callers must check the result before going on.
            MsgBox(ex.Message, vbExclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends an empty worksheet named Worksheetname to the workbook. Its only child is a Table
    ''' with a default column width of 90. The later methods locate this worksheet by that name and
    ''' write into its Table.
    ''' </summary>
    Public Function CreateWorksheet(Pfad As String, Worksheetname As String) As Boolean
        Try
            Dim doc As New XDocument
            ' The file must already exist, created by CreateXML; a missing file ends in the Catch
            ' and returns False.
            doc = XDocument.Load(Pfad)

            Dim Sheets As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Worksheet As XName = Sheets.GetName("Worksheet")
            Dim Name As XName = Sheets.GetName("Name")
            Dim opi As XNamespace = "http://www.w3.org/2000/xmlns/"
            Dim ss As XName = opi.GetName("ss")
            Dim _def As XNamespace = XNamespace.Get("")
            Dim xmlns As XName = _def.GetName("xmlns")
            Dim Table As XName = Sheets.GetName("Table")
            Dim DefaultColumnWidth As XName = Sheets.GetName("DefaultColumnWidth")

            '<Worksheet --Anfang
            Dim workbook As XElement

            ' Table must stay the first child node of the worksheet, because the other methods
            ' reach it through FirstNode. When Worksheetname is Nothing, CreateAttribute yields
            ' Nothing, the name attribute is left out, and the sheet can never be found by name.
            workbook = New XElement(Worksheet, _
                                     CreateAttribute(Name, Worksheetname), _
                                     CreateNamespaceAttribute(ss, Sheets), _
                                     CreateNamespaceAttribute(xmlns, Sheets), _
                                     New XElement(Table, _
                                                  New XAttribute(DefaultColumnWidth, "90")))
            '<Worksheet --Ende

            Dim Bk As XElement
            ' The document's nodes are the processing instruction followed by the Workbook root,
            ' so LastNode is the root; each new worksheet is added after the styles and after any
            ' earlier sheets.
            Bk = doc.LastNode

            Bk.Add(workbook)

            doc.Save(Pfad)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one header row into the named worksheet, with one cell per DataTable column in column
    ''' order. Columns named "id" in any letter case are skipped. CreateEntries applies the same
    ''' skip, so headers and values stay in the same columns.
    ''' </summary>
    Public Function CreateTableHeaders(DTable As DataTable, Pfad As String, Worksheetname As String) As Boolean
        Try
            Dim doc As New XDocument
            doc = XDocument.Load(Pfad)

            Dim Sheets As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Row As XName = Sheets.GetName("Row")
            Dim _def As XNamespace = XNamespace.Get("")
            Dim xmlns As XName = _def.GetName("xmlns")
            Dim Cell As XName = Sheets.GetName("Cell")
            Dim StyleID As XName = Sheets.GetName("StyleID")
            Dim opi As XNamespace = "http://www.w3.org/2000/xmlns/"
            Dim ss As XName = opi.GetName("ss")
            Dim Data As XName = Sheets.GetName("Data")
            Dim Type As XName = Sheets.GetName("Type")

            'Spaltenüberschriften setzen ##########################
            '<Row --Anfang
            Dim root As New XElement(Row, CreateNamespaceAttribute(xmlns, Sheets))
            Dim sub_xml As XElement = root

            For Each col As DataColumn In DTable.Columns

                ' ToLower makes the test case-insensitive, so ID, Id and id are all left out.
                If col.ColumnName.ToLower = ("id") Then
                    Continue For
                End If

                sub_xml.Add(New XElement(Cell, _
                                         New XAttribute(StyleID, "Überschrift"), _
                                         CreateNamespaceAttribute(ss, Sheets), _
                                         CreateNamespaceAttribute(xmlns, Sheets), _
                                         New XElement(Data, _
                                                      New XAttribute(Type, "String"), _
                                                      col.ColumnName.ToString)))

            Next

            '<Row --Ende
            'Spaltenüberschriften setzen ##########################

            Dim Bk As XElement
            ' When no worksheet carries that name, the method returns False before saving, and the
            ' file is left unchanged.
            Dim e As XElement = FindWorksheet("Worksheet", Nothing, doc, Worksheetname)

            If IsNothing(e) Then
                Return False
            Else
                ' FirstNode is the Table created by CreateWorksheet; the row is appended after any
                ' rows already there.
                Bk = e.FirstNode
            End If

            Bk.Add(sub_xml)

            doc.Save(Pfad)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches depth-first, in document order, for the first element whose local name matches
    ''' Nodename (ignoring case) and which has any attribute whose value equals AttributValue
    ''' exactly. The search starts at SubNode, or at the root when SubNode is Nothing. Namespace
    ''' declaration values count as attribute values too. Errors are shown and produce Nothing,
    ''' which callers treat as "not found".
    ''' </summary>
    Private Function FindWorksheet(Nodename As String, SubNode As XElement, XMLDok As XDocument, AttributValue As String) As XElement
        Try
            Dim node As XElement = If(Not IsNothing(SubNode), SubNode, XMLDok.Root)

            Dim AttributValues As New List(Of String)(GetAllAttributeValues(node))

            If (node.Name.LocalName.ToLower = Nodename.ToLower And AttributValues.Contains(AttributValue)) Then
                Return node
            End If

            ' Each child is tested before its own subtree is searched, so a match that comes
            ' earlier in the document wins over a deeper one further on.
            For Each xml_node As XElement In node.Nodes()

                AttributValues = New List(Of String)(GetAllAttributeValues(xml_node))

                If (xml_node.Name.LocalName.ToLower = Nodename.ToLower And AttributValues.Contains(AttributValue)) Then
                    Return xml_node
                End If

                ' Leaves such as Data or Author hold only text, so the search recurses only into
                ' elements that have child elements.
                If xml_node.HasElements Then

                    Dim element As XElement = FindWorksheet(Nodename, xml_node, XMLDok, AttributValue)

                    If Not IsNothing(element) Then
                        Return element
                    End If

                End If
            Next
            Return Nothing
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the value of every attribute on Node, including namespace declarations. If Node is
    ''' Nothing, the resulting exception is shown and an empty list is returned.
    ''' </summary>
    Private Function GetAllAttributeValues(Node As XElement) As List(Of String)
        Dim Liste As New List(Of String)
        Try
            For Each att As XAttribute In Node.Attributes
                Liste.Add(att.Value.ToString)
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
        End Try

        Return Liste
    End Function

    ''' <summary>
    ''' Writes a row holding the month title in column CellIndex, followed by an empty spacer row.
    ''' RowIndex is left pointing at the spacer. For example, with RowIndex 3 the title goes to row
    ''' 3, the spacer to row 4, and the caller gets back 4, so CreateEntries begins its data at row
    ''' 5.
    ''' </summary>
    Public Function CreateMonatsname(Monat As String, Pfad As String, ByRef RowIndex As Integer, CellIndex As Integer, Worksheetname As String) As Boolean
        Try
            Dim doc As New XDocument
            doc = XDocument.Load(Pfad)

            Dim Sheets As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Row As XName = Sheets.GetName("Row")
            Dim Index As XName = Sheets.GetName("Index")
            Dim opi As XNamespace = "http://www.w3.org/2000/xmlns/"
            Dim ss As XName = opi.GetName("ss")
            Dim _def As XNamespace = XNamespace.Get("")
            Dim xmlns As XName = _def.GetName("xmlns")
            Dim Cell As XName = Sheets.GetName("Cell")
            Dim StyleID As XName = Sheets.GetName("StyleID")
            Dim Data As XName = Sheets.GetName("Data")
            Dim Type As XName = Sheets.GetName("Type")

            '<Row --Anfang
            Dim root As New XElement(Row, CreateAttribute(Index, RowIndex), _
                                     CreateNamespaceAttribute(ss, Sheets), _
                                     CreateNamespaceAttribute(xmlns, Sheets))

            ' ss:Index on the cell sets its column position, so the title is not forced into the
            ' first column.
            root.Add(New XElement(Cell, _
                                  New XAttribute(StyleID, "Monatsname"), _
                                  CreateAttribute(Index, CellIndex), _
                                  CreateNamespaceAttribute(ss, Sheets), _
                                  CreateNamespaceAttribute(xmlns, Sheets), _
                                  New XElement(Data, _
                                               New XAttribute(Type, "String"), _
                                               Monat)))

            Dim Bk1 As XElement
            Dim root_bk As XElement = FindWorksheet("Worksheet", Nothing, doc, Worksheetname)

            ' When the worksheet is missing, False comes back with RowIndex unchanged and nothing
            ' saved.
            If IsNothing(root_bk) Then
                Return False
            Else
                Bk1 = root_bk.FirstNode
            End If

            Bk1.Add(root)
            ' The counter has to advance between the two additions, because the spacer row needs
            ' the next index.
            RowIndex += 1

            Bk1.Add(New XElement(Row, CreateAttribute(Index, RowIndex), _
                                     CreateNamespaceAttribute(ss, Sheets), _
                                     CreateNamespaceAttribute(xmlns, Sheets)))
            '<Row --Ende

            doc.Save(Pfad)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Appends one row per DataRow to the named worksheet, numbering each row by advancing RowIndex
    ''' before writing it; on return, RowIndex holds the index of the last row written. The cell
    ''' style and data type depend on each column's type. With an empty table nothing is added, but
    ''' the file is still saved and MonthCreated is still raised.
    ''' </summary>
    Public Function CreateEntries(Pfad As String, ByRef RowIndex As Integer, DtTable As DataTable, Worksheetname As String)
        Try
            Dim doc As New XDocument
            doc = XDocument.Load(Pfad)

            Dim root_bk As XElement = FindWorksheet("Worksheet", Nothing, doc, Worksheetname)
            If IsNothing(root_bk) Then
                ' A missing worksheet returns False without saving and without raising
                ' MonthCreated.
                Return False
            Else
                Dim bk As XElement = root_bk.FirstNode

                Dim Sheets As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
                Dim Row As XName = Sheets.GetName("Row")
                Dim Index As XName = Sheets.GetName("Index")
                Dim opi As XNamespace = "http://www.w3.org/2000/xmlns/"
                Dim ss As XName = opi.GetName("ss")
                Dim _def As XNamespace = XNamespace.Get("")
                Dim xmlns As XName = _def.GetName("xmlns")
                Dim Cell As XName = Sheets.GetName("Cell")
                Dim StyleID As XName = Sheets.GetName("StyleID")
                Dim Data As XName = Sheets.GetName("Data")
                Dim Type As XName = Sheets.GetName("Type")

                'Eintraege setzen #############################################
                For Each dRow As DataRow In DtTable.Rows
                    ' Incrementing first means the first data row lands one below the value passed
                    ' in, which is just after the spacer row from CreateMonatsname.
                    RowIndex += 1
                    Dim root As New XElement(Row, _
                                             CreateAttribute(Index, RowIndex), _
                                             CreateNamespaceAttribute(ss, Sheets), _
                                             CreateNamespaceAttribute(xmlns, Sheets))

                    For Each col As DataColumn In DtTable.Columns
                        If col.ColumnName.ToString.ToLower = ("id") Then
                            Continue For
                        End If

                        ' Cells carry no Index, so each one takes the next column, which keeps
                        ' them aligned with the header row as long as both skip the same columns.
                        Select Case col.DataType
                            Case GetType(DateTime)
                                ' A DBNull date is written as an empty cell, so the later cells
                                ' keep their columns.
                                If IsDBNull(dRow(col)) Then
                                    root.Add(New XElement(Cell, _
                                                          New XAttribute(StyleID, "Datum"), _
                                                          CreateNamespaceAttribute(ss, Sheets), _
                                                          CreateNamespaceAttribute(xmlns, Sheets)))
                                Else
                                    ' The value is converted to text and parsed back with CDate
                                    ' under the current culture, then written in the sortable form
                                    ' that SpreadsheetML's DateTime type expects, with four
                                    ' fraction digits.
                                    Dim d As DateTime = CDate(dRow(col).ToString)
                                    root.Add(New XElement(Cell, _
                                                          New XAttribute(StyleID, "Datum"), _
                                                          CreateNamespaceAttribute(ss, Sheets), _
                                                          CreateNamespaceAttribute(xmlns, Sheets), _
                                                          New XElement(Data, _
                                                                       New XAttribute(Type, "DateTime"), _
                                                                       Format(d, "yyyy-MM-ddTHH:mm:ss.ffff").ToString))) 'Datum
                                End If
                            Case GetType(Decimal)
                                root.Add(New XElement(Cell, _
                                                      New XAttribute(StyleID, "Währung"), _
                                                      CreateNamespaceAttribute(ss, Sheets), _
                                                      CreateNamespaceAttribute(xmlns, Sheets), _
                                                      New XElement(Data, _
                                                                   New XAttribute(Type, "Number"), _
                                                                   dRow(col).ToString.Replace(",", ".")))) 'Währung
                            Case Else
                                root.Add(New XElement(Cell, _
                                                      New XAttribute(StyleID, "Default"), _
                                                      CreateNamespaceAttribute(ss, Sheets), _
                                                      CreateNamespaceAttribute(xmlns, Sheets), _
                                                      New XElement(Data, _
                                                                   New XAttribute(Type, "String"), _
                                                                   dRow(col).ToString)))
                        End Select



                    Next

                    bk.Add(root)

                Next

            End If

            ' The save comes before the event, so a listener that reloads the file already sees
            ' the new rows.
            doc.Save(Pfad)

            RaiseEvent MonthCreated()

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returning Nothing for a missing value lets callers pass the result straight into an XElement
    ''' constructor, which skips Nothing content, so the attribute is simply left out.
    ''' </summary>
    Private Shared Function CreateAttribute(Name As XName, Value As Object) As XAttribute
        If Value Is Nothing Then
            Return Nothing
        End If
        Return New XAttribute(Name, Value)
    End Function

    ''' <summary>
    ''' The value is the namespace URI. Paired with a name from the xmlns namespace, this yields a
    ''' prefix declaration; paired with plain "xmlns", it yields the default one.
    ''' </summary>
    Private Shared Function CreateNamespaceAttribute(Name As XName, Ns As XNamespace) As XAttribute
        Return New XAttribute(Name, Ns.NamespaceName)
    End Function

End Class
