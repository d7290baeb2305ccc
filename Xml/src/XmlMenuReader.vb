' Builds a tree of MainMenuItem objects from an XML menu description, read from either a file path
' or a caller's stream. Both public overloads pass the stream to ReadStructurOfXml, which parses
' it and maps each top-level MenuItem element. GetSubItems applies the same mapping recursively to
' nested MenuItem elements. Header, Icon, isToplevelItem, lngKey, Name and Typ must be present on
' every item, while the other attributes fall back to defaults. An error is rethrown as a plain
' Exception, and its message gains one line naming the function at each level it passes through.
Imports Contracts.Publictypes
Imports System.Xml.Linq
Imports System.Windows
Imports System.IO

Public Class XmlMenuReader
    Implements Contracts.Xml.IXmlMenuReader

    Public Function GetMenuStructure(ByVal XmlFile As String) As System.Collections.Generic.List(Of MainMenuItem) Implements Contracts.Xml.IXmlMenuReader.GetMenuStructure
        Try
            ' Opens the file read-only, and the Using block closes it whether or not parsing
            ' succeeds.
            Using fstream As Stream = New FileStream(XmlFile, FileMode.Open, FileAccess.Read)
                Return ReadStructurOfXml(fstream)
            End Using
        Catch ex As Exception
            ' The new exception keeps the message and holds the original as its InnerException,
            ' but its type becomes plain Exception.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' The caller keeps the stream; it is not closed here, but parsing moves its position. The
    ''' stream must support seeking because parsing starts by rewinding it.
    ''' </summary>
    Public Function GetMenuStructure(XmlFile As Stream) As System.Collections.Generic.List(Of MainMenuItem) Implements Contracts.Xml.IXmlMenuReader.GetMenuStructure
        Try
            Return ReadStructurOfXml(XmlFile)
        Catch ex As Exception
            ' This wraps the exception once more, so a failure arrives as nested plain Exceptions
            ' that carry the same message text.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    Private Function ReadStructurOfXml(ByVal XmlFile As Stream) As List(Of MainMenuItem)
        Dim rval As New List(Of MainMenuItem)
        Dim mi As MainMenuItem
        Try

            ' Rewinding lets a stream that was already read, for example by an earlier call, be
            ' parsed from its start. A stream that cannot seek throws NotSupportedException here.
            XmlFile.Seek(0, System.IO.SeekOrigin.Begin)

            Dim settings As New System.Xml.XmlReaderSettings()
            ' DTDs are parsed, but with no resolver no external DTD or entity is loaded.
            ' Whitespace-only text nodes are dropped.
            settings.DtdProcessing = System.Xml.DtdProcessing.Parse
            settings.IgnoreWhitespace = True
            settings.XmlResolver = Nothing
            Dim xDoc As XDocument = XDocument.Load(System.Xml.XmlReader.Create(XmlFile, settings))
            If IsNothing(xDoc) Then
                Return New List(Of MainMenuItem)
            End If


            For Each item As XElement In xDoc.Root.Elements("MenuItem")
                mi = New MainMenuItem
                With mi

                    ' A missing required attribute makes .Value throw NullReferenceException,
                    ' which stops the whole read rather than skipping the item.
                    .Header = item.Attribute("Header").Value
                    .Icon = item.Attribute("Icon").Value
                    ' Convert.ToBoolean accepts "true" or "false" in any letter case; any other
                    ' text throws FormatException.
                    .isToplevelItem = Convert.ToBoolean(item.Attribute("isToplevelItem").Value)
                    ' An optional flag is False when its attribute is absent, but an empty or
                    ' unparsable value still throws.
                    .isCheckable = If(Not IsNothing(item.Attribute("isCheckable")), Convert.ToBoolean(item.Attribute("isCheckable").Value), False)
                    .isChecked = If(Not IsNothing(item.Attribute("isChecked")), Convert.ToBoolean(item.Attribute("isChecked").Value), False)
                    .isBlockable = If(Not IsNothing(item.Attribute("isBlockable")), Convert.ToBoolean(item.Attribute("isBlockable").Value), False)
                    .lngKey = item.Attribute("lngKey").Value
                    .Name = item.Attribute("Name").Value

                    ' The match ignores case. For example, Typ="MENUITEM" lowers to "menuitem",
                    ' equals the lowered enum name and gives MenuItem. Any other value, including
                    ' a misspelling, becomes MenuOverride.
                    Select Case item.Attribute("Typ").Value.ToLower

                        Case MainMenuItem.ItemTyp.MenuItem.ToString.ToLower
                            .Typ = MainMenuItem.ItemTyp.MenuItem
                        Case Else
                            .Typ = MainMenuItem.ItemTyp.MenuOverride
                    End Select

                    'Visibility
                    If Not IsNothing(item.Attribute("Visibility")) Then
                        ' Also case-insensitive: "Hidden" gives Hidden and "collapsed" gives
                        ' Collapsed. Unknown text falls back to Visible, the same as when the
                        ' attribute is absent.
                        Select Case item.Attribute("Visibility").Value.ToLower
                            Case Windows.Visibility.Collapsed.ToString.ToLower
                                .Visibility = Windows.Visibility.Collapsed
                            Case Windows.Visibility.Hidden.ToString.ToLower
                                .Visibility = Windows.Visibility.Hidden
                            Case Else
                                .Visibility = Windows.Visibility.Visible
                        End Select
                    Else
                        .Visibility = Windows.Visibility.Visible
                    End If

                    ' Binding attributes are copied only when present; otherwise these properties
                    ' keep whatever value a new MainMenuItem starts with.
                    If Not IsNothing(item.Attribute("EnableBinding")) Then
                        .EnableBinding = Convert.ToBoolean(item.Attribute("EnableBinding").Value)
                    End If
                    If Not IsNothing(item.Attribute("BindingSource")) Then
                        .BindingSource = item.Attribute("BindingSource").Value
                    End If
                    If Not IsNothing(item.Attribute("BindingPath")) Then
                        .BindingPath = item.Attribute("BindingPath").Value
                    End If
                    If Not IsNothing(item.Attribute("BindingProperty")) Then
                        .BindingProperty = item.Attribute("BindingProperty").Value
                    End If

                    ' The count includes child elements of any name, while GetSubItems keeps only
                    ' MenuItem children. An item whose children all have other names therefore
                    ' gets an empty SubItems list, and an item with no children keeps its initial
                    ' SubItems.
                    If item.Elements.Count > 0 Then
                        .SubItems = GetSubItems(item)
                    End If

                End With
                rval.Add(mi)
            Next
        Catch ex As Exception
            ' The function name is appended so the message traces the error's path, with any
            ' GetSubItems lines first and this line last.
            Throw New Exception(ex.Message & vbNewLine & "Function: [ReadStructurOfXml]", ex)
        End Try
        Return rval
    End Function

    ''' <summary>
    ''' Maps the MenuItem children of MainItem the same way ReadStructurOfXml maps top-level items.
    ''' The two mappings are separate copies, so a change to one does not reach the other.
    ''' </summary>
    Private Function GetSubItems(ByVal MainItem As XElement) As List(Of MainMenuItem)
        Dim rval As New List(Of MainMenuItem)
        Dim mi As MainMenuItem
        Try
            For Each item As XElement In MainItem.Elements("MenuItem")
                mi = New MainMenuItem
                With mi

                    .Header = item.Attribute("Header").Value
                    .Icon = item.Attribute("Icon").Value
                    .isToplevelItem = Convert.ToBoolean(item.Attribute("isToplevelItem").Value)
                    .isCheckable = If(Not IsNothing(item.Attribute("isCheckable")), Convert.ToBoolean(item.Attribute("isCheckable").Value), False)
                    .isChecked = If(Not IsNothing(item.Attribute("isChecked")), Convert.ToBoolean(item.Attribute("isChecked").Value), False)
                    .isBlockable = If(Not IsNothing(item.Attribute("isBlockable")), Convert.ToBoolean(item.Attribute("isBlockable").Value), False)
                    .lngKey = item.Attribute("lngKey").Value
                    .Name = item.Attribute("Name").Value

                    Select Case item.Attribute("Typ").Value.ToLower

                        Case MainMenuItem.ItemTyp.MenuItem.ToString.ToLower
                            .Typ = MainMenuItem.ItemTyp.MenuItem
                        Case Else
                            .Typ = MainMenuItem.ItemTyp.MenuOverride
                    End Select

                    'Visibility
                    If Not IsNothing(item.Attribute("Visibility")) Then
                        Select Case item.Attribute("Visibility").Value.ToLower
                            Case Windows.Visibility.Collapsed.ToString.ToLower
                                .Visibility = Windows.Visibility.Collapsed
                            Case Windows.Visibility.Hidden.ToString.ToLower
                                .Visibility = Windows.Visibility.Hidden
                            Case Else
                                .Visibility = Windows.Visibility.Visible
                        End Select
                    Else
                        .Visibility = Windows.Visibility.Visible
                    End If

                    If Not IsNothing(item.Attribute("EnableBinding")) Then
                        .EnableBinding = Convert.ToBoolean(item.Attribute("EnableBinding").Value)
                    End If
                    If Not IsNothing(item.Attribute("BindingSource")) Then
                        .BindingSource = item.Attribute("BindingSource").Value
                    End If
                    If Not IsNothing(item.Attribute("BindingPath")) Then
                        .BindingPath = item.Attribute("BindingPath").Value
                    End If
                    If Not IsNothing(item.Attribute("BindingProperty")) Then
                        .BindingProperty = item.Attribute("BindingProperty").Value
                    End If

                    If item.Elements.Count > 0 Then
                        ' Recurses once per nesting level, and only the depth of the document
                        ' limits it.
                        .SubItems = GetSubItems(item)
                    End If

                End With
                rval.Add(mi)
            Next
        Catch ex As Exception
            ' Each failing recursion level adds its own line, so a failure inside the third nested
            ' call carries three GetSubItems lines.
            Throw New Exception(ex.Message & vbNewLine & "Function: [GetSubItems]", ex)
        End Try
        Return rval
    End Function
End Class
