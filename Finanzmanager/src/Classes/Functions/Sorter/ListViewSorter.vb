Imports System.ComponentModel

Namespace Finanzmanager.Classes.Functions.Sorter
    ''' <summary>
    ''' Sorts a ListView by the GridView column whose header was clicked: by the column's binding
    ''' path, else by its header text. A second click on the same column turns the direction round.
    ''' </summary>
    Public Class ListViewSorter
        Private _LastHeaderClicked As GridViewColumnHeader = Nothing

        Public Property SortDirection As ListSortDirection = ListSortDirection.Ascending

        Public Sub GridViewColumnHeaderClickedHandler(sender As Object, e As RoutedEventArgs)
            Dim lHeaderClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
            Dim lListView As ItemsControl = TryCast(sender, ItemsControl)
            ' The filler header right of the last column has no column.
            If IsNothing(lHeaderClicked) OrElse IsNothing(lHeaderClicked.Column) OrElse IsNothing(lListView) Then Exit Sub

            If lHeaderClicked Is _LastHeaderClicked AndAlso SortDirection = ListSortDirection.Ascending Then
                SortDirection = ListSortDirection.Descending
            Else
                SortDirection = ListSortDirection.Ascending
            End If
            _LastHeaderClicked = lHeaderClicked

            Dim lBinding As Binding = TryCast(lHeaderClicked.Column.DisplayMemberBinding, Binding)
            Dim lSortBy As String = If(IsNothing(lBinding), TryCast(lHeaderClicked.Column.Header, String), lBinding.Path.Path)
            If String.IsNullOrEmpty(lSortBy) Then Exit Sub

            Dim lView As ICollectionView = If(IsNothing(lListView.ItemsSource), lListView.Items, CollectionViewSource.GetDefaultView(lListView.ItemsSource))
            lView.SortDescriptions.Clear()
            lView.SortDescriptions.Add(New SortDescription(lSortBy, SortDirection))
            lView.Refresh()
        End Sub
    End Class
End Namespace
