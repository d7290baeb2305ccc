Imports Finanzmanager.Classes.Functions.Sorter
Imports System.Reflection
Imports Finanzmanager.Model
Imports Finanzmanager.Classes.Helper.View
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Namespace Finanzmanager.View.Usercontrols
'''' <summary>
'''' Interaktionslogik für Bookings.xaml
'''' </summary>
Partial Public Class Bookings

    ''' <summary>
    ''' One instance per control, so the last sort direction survives between header clicks.
    ''' </summary>
    Private ListViewSorter As New ListViewSorter

    ''' <summary>
    ''' Sorts the ListView columns
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub GridViewColumnHeaderClickedHandler(sender As Object, e As RoutedEventArgs)

        Try

            ' Must run before the arrow is chosen, because SortDirection below has to reflect this
            ' click.
            ListViewSorter.GridViewColumnHeaderClickedHandler(sender, e)

            'change arrow
            Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)

            ' The filler header right of the last column has no Content and no Column, so it gets
            ' no arrow.
            If Not IsNothing(headerClicked) AndAlso Not IsNothing(headerClicked.Content) Then ' sort image for Datagrid

                If ListViewSorter.SortDirection = ComponentModel.ListSortDirection.Ascending Then

                    ' If the resource is missing, TryCast yields Nothing and the column falls back
                    ' to the default header template.
                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)

                Else

                    headerClicked.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)

                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Handles the ListViewBookings's ContextMenuOpening
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">An event argument</param>
    Private Sub ListViewBookings_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

        ' Read by reflection because the clicked element can be of any type; one without a
        ' DataContext property lets the menu open.
        Dim dataContext As PropertyInfo = e.OriginalSource.GetType.GetProperty("DataContext")

        If Not IsNothing(dataContext) Then

            ' Handling the event cancels the menu, so it only opens over an element bound to a
            ' Booking, not over headers or blank space.
            If Not TypeOf (dataContext.GetValue(e.OriginalSource, Nothing)) Is Booking Then

                e.Handled = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles the ListViewBookings's KeyUp event
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">A KeyEventArgs</param>
    Private Sub ListViewBookings_KeyUp(sender As Object, e As KeyEventArgs) Handles ListViewBookings.KeyUp

        Try

            If e.Key = Key.Delete Then

                If Not IsNothing(ListViewBookings.SelectedItem) Then

                End If

            End If

            e.Handled = True

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Handles the ListViewBookings's MouseDoubleClick
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">An event argument</param>
    Private Sub ListViewBookings_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListViewBookings.MouseDoubleClick

        Try
            ' To check the content -- FrameworkElement
            Dim source = TryCast(e.OriginalSource, FrameworkElement)

            ' Exit when there's no content
            If IsNothing(source) Then Exit Sub ' Source is nothing -- meaning there is something not normal clicked

            ' Exit when there's no ListViewItem
            If Not New ListViewHelper().IsListViewItem(source, 20) Then

                ' Double clicks outside a list item are marked handled, so later handlers that
                ' respect Handled ignore them.
                e.Handled = True

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Handles the HyperlinkFilterCategories's Click event and show the
    ''' PopupFilterCategories
    ''' </summary>
    ''' <param name="sender">Object</param>
    ''' <param name="e">An event argument</param>
    Private Sub HyperlinkFilterCategories_Click(sender As Object, e As RoutedEventArgs)

		' Only opens; unlike the columns popup, a second click does not close it.
		PopupFilterCategories.IsOpen = True

	End Sub

	''' <summary>
	''' Handles the ListViewBookings MouseRightButtonDown
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	Private Sub ListViewBookings_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ListViewBookings.MouseRightButtonDown

		Dim itm = TryCast(sender, ListViewItem)
		If Not IsNothing(itm) Then

			itm.IsSelected = True

		Else
			ListViewBookings.SelectedItem = Nothing
		End If

	End Sub

	''' <summary>
	''' Show the PopupShowColumns and hides it if it's already open
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	Private Sub HyperlinkShowColumns_Click(sender As Object, e As RoutedEventArgs)

		PopupShowColumns.IsOpen = Not PopupShowColumns.IsOpen

	End Sub


	Private Sub Bookings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' A missing storyboard resource skips the entry animation instead of failing the load.
		Dim mainGridFlyInStoryboard As Storyboard = TryFindResource("UserControlFlyIn")
		If Not IsNothing(mainGridFlyInStoryboard) Then
			mainGridFlyInStoryboard.Begin(Me)
		End If
	End Sub

    Private Sub HyperlinkFilterBankAccounts_Click(sender As Object, e As RoutedEventArgs)
        PopupFilterBankAccounts.IsOpen = True
    End Sub



End Class
End Namespace
