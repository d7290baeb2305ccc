' Wraps XmlDocument file operations behind IXml. Each public method takes a file path, loads a
' fresh XmlDocument, works on the first node matched by an XPath expression and, if it changes
' anything, saves back to the same path. No document is kept between calls, so every call reads
' the file again. Errors inside the Try blocks become return values instead of exceptions: False
' for the Boolean methods and "ERROR" for the read.
Imports System.Xml
Imports Contracts.Publictypes
Imports System.Windows

Public Class XML
    Implements Contracts.Xml.IXml

#Region "Public Methods"
    ''' <summary>
    ''' Creates or overwrites the file at Document with an XML declaration and one empty root
    ''' element. An invalid root name makes CreateElement throw, so the method returns False before
    ''' anything is written.
    ''' </summary>
    Public Function XMLDok_erstellen(ByVal Document As String, ByVal NameWurzelElement As String) As Boolean Implements Contracts.Xml.IXml.XMLDok_erstellen
        Dim xmlDoc As XmlDocument = New XmlDocument()

        Dim weaNode As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)

        Try
            Dim rootNode As XmlElement = xmlDoc.CreateElement(NameWurzelElement)
            ' DocumentElement is still Nothing here, so the declaration becomes the first child.
            ' The root is appended after it, which keeps the declaration at the top as XML
            ' requires.
            xmlDoc.InsertBefore(weaNode, xmlDoc.DocumentElement)

            xmlDoc.AppendChild(rootNode)
            xmlDoc.Save(Document)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns an empty string when the node is missing, has no attributes or lacks the named
    ''' attribute. Returns "ERROR" when loading, evaluating the XPath or casting to XmlElement
    ''' fails.
    ''' </summary>
    Public Function XML_Wert_lesen(ByVal Document As String, ByVal XPath As String, ByVal Bezeichnung As String) As String Implements Contracts.Xml.IXml.XML_Wert_lesen
        Dim xmlDoc As XmlDocument = New XmlDocument()
        ' With no resolver, Load does not fetch external resources that the document refers to.
        xmlDoc.XmlResolver = Nothing
        Dim rueckgabe As String

        rueckgabe = ""

        Try
            xmlDoc.Load(Document)
            ' SelectSingleNode returns an XmlNode. The implicit cast to XmlElement throws if the
            ' match is an attribute or text node, and the Catch below handles it.
            Dim element As XmlElement = xmlDoc.SelectSingleNode(XPath)
            If Not element Is Nothing Then
                If element.HasAttributes Then
                    rueckgabe = element.GetAttribute(Bezeichnung)
                End If
            End If
        Catch ex As Exception
            rueckgabe = "ERROR"
        End Try
        Return rueckgabe

    End Function

    ''' <param name="Document">mit diesem Dokument</param>
    ''' <param name="XPath">An dieser Stelle</param>
    ''' <param name="Bezeichnung">wird ein Attribut mit einem gewünschtem Namen erstellt</param>
    ''' <param name="Wert">und diesem Wert gefüllt</param>
    ''' <returns>Boolean</returns>
    Public Function XML_Wert_Speichern(ByVal Document As String, ByVal XPath As String, ByVal Bezeichnung As String, ByVal Wert As String) As Boolean Implements Contracts.Xml.IXml.XML_Wert_Speichern
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(Document)
            ' If nothing matches, element is Nothing and SetAttribute throws, so the file is left
            ' unchanged and the method returns False. An existing attribute with the same name is
            ' overwritten.
            Dim element As XmlElement = xmlDoc.SelectSingleNode(XPath)
            element.SetAttribute(Bezeichnung, Wert)
            xmlDoc.Save(Document)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Prüft ob der angegebene Knoten existiert.
    ''' </summary>
    Public Function KnotenExists(ByVal Document As String, ByVal KnotenXPath As String) As Boolean Implements Contracts.Xml.IXml.KnotenExists

        Dim rVal As Boolean = False

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(Document)
            ' Because element is typed as XmlNode, a match of any node type counts, including
            ' attributes and text. A malformed XPath or an unreadable file also gives False.
            Dim element As XmlNode = xmlDoc.SelectSingleNode(KnotenXPath)
            If element Is Nothing Then
                rVal = False
            Else
                rVal = True
            End If
        Catch ex As Exception
            rVal = False
        End Try

        Return rVal

    End Function

    ''' <summary>
    ''' Appends a new empty element named Knoten as the last child of the target. Calling it twice
    ''' with the same name gives two sibling elements, not one.
    ''' </summary>
    Public Function Knoten_anlegen(ByVal Document As String, ByVal KnotenXPath As String, ByVal Knoten As String) As Boolean Implements Contracts.Xml.IXml.Knoten_anlegen

        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Dim element2 As XmlElement
        Try
            'Laden der Xml-DateI
            xmlDoc.Load(Document)
            element2 = xmlDoc.CreateElement(Knoten)

            'xPath in Dokument setzen
            Dim element As XmlElement = xmlDoc.SelectSingleNode(KnotenXPath)
            ' If the XPath matched nothing, element is Nothing and this call throws, so nothing is
            ' saved.
            element.AppendChild(element2)
            xmlDoc.Save(Document)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the first node matched by the XPath in Parent, together with its whole subtree.
    ''' </summary>
    Public Function Knoten_loeschen(ByVal Document As String, ByVal Parent As String) As Boolean Implements Contracts.Xml.IXml.Knoten_loeschen
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(Document)
            Dim navigator As System.Xml.XPath.XPathNavigator = xmlDoc.CreateNavigator()
            navigator.MoveToRoot()
            ' Returns Nothing when there is no match, so DeleteSelf throws and the method returns
            ' False.
            navigator = navigator.SelectSingleNode(Parent)
            navigator.DeleteSelf()

            xmlDoc.Save(Document)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <param name="Document">mit diesem Dokument</param>
    ''' <param name="XPath">An dieser Stelle</param>
    ''' <param name="Bezeichnung">wird überprüft ob ein Attribut mit diesen Namen vorhanden ist</param>
    ''' <returns>Boolean</returns>
    Public Function Attribut_vorhanden(ByVal Document As String, ByVal XPath As String, ByVal Bezeichnung As String) As Boolean Implements Contracts.Xml.IXml.Attribut_vorhanden
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        Dim rueckgabe As Boolean
        rueckgabe = False
        ' Every exception is swallowed, so False can mean either that the attribute is absent or
        ' that the read failed.
        Try
            xmlDoc.Load(Document)
            Dim element As XmlElement = xmlDoc.SelectSingleNode(XPath)
            If Not element Is Nothing Then
                If element.HasAttribute(Bezeichnung) Then
                    rueckgabe = True
                End If
            End If
        Catch ex As Exception

        End Try

        Return rueckgabe
    End Function

#End Region

End Class
