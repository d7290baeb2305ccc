' Contract for turning an XML menu definition, given as a Stream or a String, into a list of
' MainMenuItem entries.
Option Strict On
Option Explicit On

Imports System.IO
Imports Finanzmanager.Contracts.Publictypes

Namespace Finanzmanager.Contracts.Xml
    Public Interface IXmlMenuReader

        Function GetMenuStructure(XmlFile As Stream) As List(Of MainMenuItem)

        Function GetMenuStructure(XmlFile As String) As List(Of MainMenuItem)

    End Interface
End Namespace
