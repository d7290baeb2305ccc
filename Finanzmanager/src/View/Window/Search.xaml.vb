' Search window where Enter runs the search command and clicking a list column header sorts by
' that column and shows an arrow for the direction. Sorting is handed to one ListViewSorter
' instance that lives as long as the window, so it can remember the last column and direction
' between clicks.
Imports System.Windows
Imports System.Windows.Controls
Imports Finanzmanager.Special

Namespace Finanzmanager.View.Window
    Partial Public Class Search

#Region "Constructor"
        Public Sub New()
            InitializeComponent()
        End Sub
#End Region

#Region "Functions"

#Region "Event"
        Private Sub Search_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
            TxtSearch.Focus()
        End Sub
        ''' <summary>
        ''' Handled on the window itself, so releasing Enter in any focused control starts the
        ''' search, provided the command allows it.
        ''' </summary>
        Private Sub Search_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyUp
            If (e.Key = Input.Key.Enter) AndAlso Me.CmdSearch.Command.CanExecute(Me.CmdSearch.CommandParameter) Then
                Me.CmdSearch.Command.Execute(Me.CmdSearch.CommandParameter)
            End If
        End Sub
#End Region

#End Region

#Region "ListViewColumn-Sort"
        Private ListViewSorter As New ListViewSorter
        Private Sub GridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Try
                ListViewSorter.GridViewColumnHeaderClickedHandler(sender, e)

                ' SortDirection is read only after the sorter has handled the click, so the arrow
                ' shows the new order; headers with no content are skipped.
                Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
                If (Not IsNothing(headerClicked)) Then
                    If (Not IsNothing(headerClicked.Content)) Then
                        If ListViewSorter.SortDirection = System.ComponentModel.ListSortDirection.Ascending Then
                            headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
                        Else
                            headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub
#End Region

    End Class
End Namespace
