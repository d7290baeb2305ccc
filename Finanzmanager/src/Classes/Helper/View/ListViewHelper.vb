Namespace Finanzmanager.Classes.Helper.View
    ''' <summary>
    ''' Tells whether an element of a ListView lies inside one of its rows.
    ''' </summary>
    Public Class ListViewHelper
        ''' <summary>
        ''' Walks up from Source, at most MaxDepth steps, looking for a ListViewItem. Text elements
        ''' (e.g. a Run) are left through the logical tree, visuals through the visual tree.
        ''' </summary>
        Public Function IsListViewItem(Source As DependencyObject, Optional MaxDepth As Integer = 20) As Boolean
            Dim lElement As DependencyObject = Source
            For lStep As Integer = 0 To MaxDepth
                If IsNothing(lElement) Then Return False
                If TypeOf lElement Is ListViewItem Then Return True
                If TypeOf lElement Is Visual OrElse TypeOf lElement Is Media3D.Visual3D Then
                    lElement = System.Windows.Media.VisualTreeHelper.GetParent(lElement)
                Else
                    lElement = LogicalTreeHelper.GetParent(lElement)
                End If
            Next
            Return False
        End Function
    End Class
End Namespace
