Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Finanzmanager.Classes.ExtendedControls
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Helper.View

Namespace Finanzmanager.View.Usercontrols

#Region "NewBooking Template"

    ''' <summary>
    ''' Interaction logic for NewBookingTemplate.xaml
    ''' </summary>
    Partial Public Class NewBookingTemplate


        Private ListViewSorter As New Sorter.ListViewSorter
        ''' <summary>
        ''' Handles listview column clicks to sort the listview by the column
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub GridViewColumnHeaderClickedHandler(sender As Object, e As RoutedEventArgs)
            Try
                ' Sorting runs before SortDirection is read, so the arrow follows the direction
                ' this click produced.
                Me.ListViewSorter.GridViewColumnHeaderClickedHandler(sender, e)

                Dim i_oClickedColumn As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
                ' Kontrolliert ob es das clicken den Column header war, oder eine angeklickte Reihe
                If Not IsNothing(i_oClickedColumn) AndAlso
                    Not IsNothing(i_oClickedColumn.Content) Then
                    ' Up arrow for ascending, down arrow for descending. If the resource key is
                    ' missing, TryCast gives Nothing and the header shows plain text.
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
        Private Sub LstViewVorlagen_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles LstViewVorlagen.MouseDoubleClick
            Try
                Dim element As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
                If IsNothing(element) Then Exit Sub
                Dim hlp As New ListViewHelper

                ' Double clicks that do not land on a template row are marked handled, so later
                ' handlers on the route do not act on them.
                If Not hlp.IsListViewItem(element) Then
                    e.Handled = True
                End If
            Catch ex As Exception

            End Try
        End Sub


    End Class

#End Region

End Namespace
