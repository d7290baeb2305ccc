' Code-behind for a user control whose list view is sorted by clicking a column header. Sorting is
' delegated to the ListViewSorter field. The clicked header then gets the up- or down-arrow
' template from the control's resources, based on the sorter's resulting direction.
Imports Finanzmanager.Special
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Finanzmanager.View.Usercontrols
Public Class NewRecordTemplate
    Private ListViewSorter As New ListViewSorter
    Private Sub GridViewColumnHeaderClickedHandler(sender As Object, e As RoutedEventArgs)
        Try
            ListViewSorter.GridViewColumnHeaderClickedHandler(sender, e)
            Dim column As GridViewColumnHeader
            column = TryCast(e.OriginalSource, GridViewColumnHeader)
            ' Headers with no content are left unchanged; any exception from sorting or the
            ' template lookup is swallowed, so a header click never throws.
            If IsNothing(column) = False AndAlso IsNothing(column.Content) = False Then
                If ListViewSorter.SortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                    column.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    column.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
