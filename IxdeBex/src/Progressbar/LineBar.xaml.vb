' Declares the LineBar class inside the Progressbar namespace; its body here holds no members.
Imports System.Windows.Media.Animation

Namespace Progressbar
Public Class LineBar
End Class
End Namespace
