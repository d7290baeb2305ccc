' Bundles a font family, size, color, weight and style into one object, with no logic of its own.
Imports System.Windows

Namespace Finanzmanager.CustomTypes
Public Class FlowDocumentFont

    Public Property Family As Media.FontFamily

    Public Property Size As Double

    Public Property Color As Media.Color

    Public Property Weight As FontWeight

    Public Property Style As FontStyle

End Class
End Namespace
