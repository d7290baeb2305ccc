' Window code-behind where right-clicking a tree view item makes it the selected item; any other
' sender is ignored.
Imports Finanzmanager.Special
Imports System.Windows.Controls
Imports System.Windows.Shell

Namespace Finanzmanager.View.Window
Partial Public Class DocumentManager
    Private Sub TreeViewItem_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim topTreeViewItem = TryCast(sender, TreeViewItem)
        If topTreeViewItem IsNot Nothing Then
            topTreeViewItem.IsSelected = True
        End If
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
