' Reads table definitions from an XML document whose root's child elements each describe a table
' through Name, CreatePrimaryKey and PrimaryKey attributes, "column" children and an optional
' "rows" block of default row values. The public overloads take either a file path, opened
' read-only for the length of the call, or a stream the caller owns, and pass it to one of two
' private parsers. Reader picks one table by case-insensitive name, while ReaderAll collects every
' named table whose SingleProtection is false. Both parsers rewind the stream before loading and
' seek to its end afterwards, on success and failure alike. Every error is rethrown with the
' original as inner exception.
Option Explicit On
Option Strict On
Option Infer Off

Public Class XmlTableReader
    Implements Contracts.Xml.IXmlTableReader

#Region "Public Methods"
    Public Function GetTableSchema(Document As String, Table As String) As Contracts.Xml.IXmlTableReader.XmlTable Implements Contracts.Xml.IXmlTableReader.GetTableSchema
        Try
            ' The Using block disposes the file stream on exit, also when Reader throws; the
            ' returned table is fully built by then.
            Using S As New IO.FileStream(Document, IO.FileMode.Open, IO.FileAccess.Read)
                Return Reader(S, Table)
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Function GetTableSchema(Document As IO.Stream, Table As String) As Contracts.Xml.IXmlTableReader.XmlTable Implements Contracts.Xml.IXmlTableReader.GetTableSchema
        Try
            Return Reader(Document, Table)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Function GetAllTableSchema(Document As IO.Stream) As System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable) Implements Contracts.Xml.IXmlTableReader.GetAllTableSchema
        Try
            Return ReaderAll(Document)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    Public Function GetAllTableSchema(Document As String) As System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable) Implements Contracts.Xml.IXmlTableReader.GetAllTableSchema
        Try
            Using S As New IO.FileStream(Document, IO.FileMode.Open, IO.FileAccess.Read)
                Return ReaderAll(S)
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
#End Region

#Region "Privates"
    ''' <summary>
    ''' When no element matches, the new XmlTable comes back unfilled rather than Nothing. If
    ''' several elements match, later ones overwrite Name, CreatePrimaryKey, PrimaryKey and
    ''' DefaultContent, while their columns are appended after the earlier ones.
    ''' </summary>
    Private Function Reader(Document As IO.Stream, Table As String) As Contracts.Xml.IXmlTableReader.XmlTable
        Try
            Dim xTabelle As New Contracts.Xml.IXmlTableReader.XmlTable


            ' XDocument.Load reads from the current position, so the stream is rewound first; a
            ' stream that cannot seek throws here and is wrapped below.
            Document.Seek(0, IO.SeekOrigin.Begin)
            Dim xFile As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(Document)

            For Each tElement As System.Xml.Linq.XElement In xFile.Root.Elements
                ' Elements without a Name attribute fall into the empty branch and are skipped.
                If IsNothing(tElement.Attribute("Name")) Then
                Else
                    If String.IsNullOrWhiteSpace(tElement.Attribute("Name").Value) Then Continue For
                    ' Both sides are lowercased, so a request for "orders" matches Name="ORDERS".
                    If tElement.Attribute("Name").Value.ToLower = Table.ToLower Then
                        xTabelle.Name = tElement.Attribute("Name").Value
                        ' A missing attribute makes .Value throw NullReferenceException.
                        ' Convert.ToBoolean accepts "True" or "false" in any case, but a value
                        ' such as "1" raises FormatException.
                        xTabelle.CreatePrimaryKey = Convert.ToBoolean(tElement.Attribute("CreatePrimaryKey").Value)
                        xTabelle.PrimaryKey = tElement.Attribute("PrimaryKey").Value
                        For Each cElement As System.Xml.Linq.XElement In tElement.Elements
                            ' Child element names are compared case-insensitively, and children
                            ' other than column and rows are ignored.
                            Select Case cElement.Name.ToString.ToLower
                                Case "column"
                                    xTabelle.Spalten.Add(New Contracts.Xml.IXmlTableReader.XmlTable.XmlColumn With {
                                                            .Name = cElement.Attribute("Name").Value,
                                                            .Typ = cElement.Attribute("Typ").Value})

                                Case "rows"
                                    If IsNothing(cElement.Elements("Row")) Then Continue For
                                    Dim Row As New System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent)
                                    For Each rElement As System.Xml.Linq.XElement In cElement.Elements("Row")
                                        Dim Rc As New Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent
                                        ' Each Column inside a Row becomes one Content entry in
                                        ' document order. A missing Typ, Value or Name attribute
                                        ' throws.
                                        For Each fElement As System.Xml.Linq.XElement In rElement.Elements("Column")
                                            Rc.RowContent.Add(New Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent.Content With {
                                                              .Typ = fElement.Attribute("Typ").Value,
                                                              .Value = fElement.Attribute("Value").Value,
                                                              .ColumnName = fElement.Attribute("Name").Value})
                                        Next
                                        Row.Add(Rc)
                                    Next
                                    ' A second rows element replaces the list built from the first
                                    ' instead of adding to it.
                                    xTabelle.DefaultContent = Row
                            End Select
                        Next
                    End If
                End If
            Next
            Return xTabelle
        Catch ex As Exception
            Throw New Exception("Error while Reading TableSchema. Function [Reader]" & vbNewLine & ex.Message, ex)
        Finally
            ' The stream is left at its end even after a failure; for the path overloads it is
            ' disposed right after.
            Document.Seek(0, IO.SeekOrigin.End)
        End Try
    End Function
    ''' <summary>
    ''' Unlike Reader, this parser has no name filter and returns the list in document order,
    ''' duplicates included. An empty root yields an empty list.
    ''' </summary>
    Private Function ReaderAll(Document As IO.Stream) As System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable)
        Try
            Dim xTabelle As Contracts.Xml.IXmlTableReader.XmlTable
            Dim xTabellen As New System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable)

            Document.Seek(0, IO.SeekOrigin.Begin)
            Dim xFile As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(Document)

            For Each tElement As System.Xml.Linq.XElement In xFile.Root.Elements
                ' A fresh instance per element keeps tables from sharing column or row lists;
                ' elements that are later skipped simply discard it.
                xTabelle = New Contracts.Xml.IXmlTableReader.XmlTable
                If IsNothing(tElement.Attribute("Name")) Then
                Else
                    If String.IsNullOrWhiteSpace(tElement.Attribute("Name").Value) Then Continue For
                    ' Every named element must carry SingleProtection, or .Value throws. Tables
                    ' set to True are left out here but can still be fetched one at a time through
                    ' Reader by name.
                    If Convert.ToBoolean(tElement.Attribute("SingleProtection").Value) Then Continue For
                    xTabelle.Name = tElement.Attribute("Name").Value
                    xTabelle.CreatePrimaryKey = Convert.ToBoolean(tElement.Attribute("CreatePrimaryKey").Value)
                    xTabelle.PrimaryKey = tElement.Attribute("PrimaryKey").Value
                    For Each cElement As System.Xml.Linq.XElement In tElement.Elements
                        Select Case cElement.Name.ToString.ToLower
                            Case "column"
                                xTabelle.Spalten.Add(New Contracts.Xml.IXmlTableReader.XmlTable.XmlColumn With {
                                                        .Name = cElement.Attribute("Name").Value,
                                                        .Typ = cElement.Attribute("Typ").Value})

                            Case "rows"
                                If IsNothing(cElement.Elements("Row")) Then Continue For
                                Dim Row As New System.Collections.Generic.List(Of Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent)
                                For Each rElement As System.Xml.Linq.XElement In cElement.Elements("Row")
                                    Dim Rc As New Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent
                                    For Each fElement As System.Xml.Linq.XElement In rElement.Elements("Column")
                                        Rc.RowContent.Add(New Contracts.Xml.IXmlTableReader.XmlTable.XmlRowContent.Content With {
                                                          .Typ = fElement.Attribute("Typ").Value,
                                                          .Value = fElement.Attribute("Value").Value,
                                                          .ColumnName = fElement.Attribute("Name").Value})
                                    Next
                                    Row.Add(Rc)
                                Next
                                xTabelle.DefaultContent = Row
                        End Select
                    Next
                    ' Only elements that passed the Name and SingleProtection checks reach the
                    ' list.
                    xTabellen.Add(xTabelle)
                End If
            Next
            Return xTabellen
        Catch ex As Exception
            Throw New Exception("Error while Reading TableSchema. Function [Reader]" & vbNewLine & ex.Message, ex)
        Finally
            Document.Seek(0, IO.SeekOrigin.End)
        End Try
    End Function
#End Region


End Class
