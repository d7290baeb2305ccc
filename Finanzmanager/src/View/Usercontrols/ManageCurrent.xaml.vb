Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Finanzmanager.Classes.ExtendedControls
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Helper.View
Imports Finanzmanager.Classes.Interfaces
Imports Finanzmanager.Classes.Converters
Imports Finanzmanager.Interface

Namespace Finanzmanager.View.Usercontrols

#Region "Managecurrent"

    ''' <summary>
    ''' Interaction logic for managecurrent.xaml
    ''' </summary>
    Partial Public Class ManageCurrent

        Private ListViewSorter As New Sorter.ListViewSorter

        ''' <summary>
        ''' Handles listview column clicks to sort the listview by the column
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub GridViewColumnHeaderClickedHandler(sender As Object, e As RoutedEventArgs)
            Try
                ' Sorting runs first, so SortDirection read below already holds the direction set
                ' by this click.
                Me.ListViewSorter.GridViewColumnHeaderClickedHandler(sender, e)

                Dim i_oClickedColumn As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
                ' Kontrolliert ob es das clicken den Column header war, oder eine angeklickte Reihe
                If Not IsNothing(i_oClickedColumn) AndAlso
                    Not IsNothing(i_oClickedColumn.Content) Then
                    ' Ascending shows the up arrow and descending the down arrow. A missing
                    ' resource key gives Nothing, which leaves the plain header text.
                    If ListViewSorter.SortDirection = ListSortDirection.Ascending Then
                        i_oClickedColumn.Column.HeaderTemplate = TryCast(Me.Resources!HeaderTemplateArrowUp, DataTemplate)
                    Else
                        i_oClickedColumn.Column.HeaderTemplate = TryCast(Me.Resources!HeaderTemplateArrowDown, DataTemplate)
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Prevent a doubleclick on the scrollbar
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub LstViewLaufendes_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LstViewLaufendes.MouseDoubleClick
            Try
                Dim element As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
                If IsNothing(element) Then Exit Sub
                Dim hlp As New ListViewHelper

                ' Double clicks on the scrollbar, header or empty space are marked handled so
                ' later handlers on the route ignore them. Only double clicks on a row pass
                ' through.
                If Not hlp.IsListViewItem(element) Then
                    e.Handled = True
                End If
            Catch ex As Exception

            End Try
        End Sub
    End Class
#End Region

End Namespace
