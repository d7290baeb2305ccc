' Extends TreeView with a two-way bindable SelectedItem fed from the tree's selection event, and
' with type-to-select. Key presses coming less than a second apart build a prefix, and the first
' top-level TreeItem whose Name starts with it is selected.
#Region " Imports "

Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Input
Imports Finanzmanager.ViewModel.Control
Imports System.Collections.ObjectModel

#End Region ' Imports

#Region " ExtTreeView "

Namespace Finanzmanager.Classes.ExtendedControls

    Public Class ExtTreeView
        Inherits TreeView

        ''' <summary>
        ''' Key names typed so far; restarted when more than a second passes between keys.
        ''' </summary>
        Private KeyUpKies As String = String.Empty
        Private LastKeyUpTime As Date = Now

#Region " Sub "

        ''' <summary>
        ''' Registered under the name SelectedItem and hiding TreeView's read-only property of that
        ''' name so it can be bound; setting it does not select a node.
        ''' </summary>
        Public Shared ReadOnly SelectedItemDependencyProperty As DependencyProperty = DependencyProperty.Register("SelectedItem", GetType(Object), GetType(ExtTreeView), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, AddressOf SelectedItem_Changed))

#End Region ' Sub

#Region " Constructor "

        Sub New()

            AddHandler SelectedItemChanged, AddressOf SelectedTreeViewItem_Changed
            AddHandler KeyUp, AddressOf KeyUp_Event

        End Sub

#End Region ' Constructor

#Region " Property "

        Public Property SelectedItem() As Object
            Get
                Return GetValue(SelectedItemDependencyProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(SelectedItemDependencyProperty, value)
            End Set
        End Property

        Shared Sub SelectedItem_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            If Not IsNothing(e.NewValue) Then

                If Not DirectCast(d, ExtTreeView).SelectedItem.Equals(e.NewValue) Then
                    DirectCast(d, ExtTreeView).SelectedItem = e.NewValue
                End If

            End If

        End Sub

        ''' <summary>
        ''' The tree's selection reaches the bound property when it holds Nothing or a different
        ''' value; otherwise the event is marked handled.
        ''' </summary>
        Private Sub SelectedTreeViewItem_Changed(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))

            If Not IsNothing(e.NewValue) Then

                ' SelectedItem here is this class's bindable property, not TreeView's own.
                If IsNothing(SelectedItem) OrElse Not SelectedItem.Equals(e.NewValue) Then

                    SelectedItem = e.NewValue

                Else
                    e.Handled = True
                End If

            End If

        End Sub

        Private Sub KeyUp_Event(sender As Object, e As System.Windows.Input.KeyEventArgs)

            Dim _ExtTreeView As ExtTreeView = TryCast(sender, ExtTreeView)
            If IsNothing(_ExtTreeView) Then Return

            ' Type-to-select works only when ItemsSource is an ObservableCollection(Of TreeItem);
            ' any other source is left alone.
            If IsNothing(_ExtTreeView.ItemsSource) Then Return

            Dim _ObservableCollection As ObservableCollection(Of TreeItem) = TryCast(_ExtTreeView.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TreeItem))
            If IsNothing(_ObservableCollection) Then Return

            ' Example: pressing B then A within a second gives BA, and after a longer pause just
            ' A. Key names come from e.Key, so a digit 1 adds D1 and the space bar adds Space to
            ' the prefix.
            If (Now - LastKeyUpTime).TotalMilliseconds > 1000 Then
                KeyUpKies = e.Key.ToString
            Else
                KeyUpKies = KeyUpKies & e.Key.ToString
            End If

            LastKeyUpTime = Now

            ' The result is ignored; with no match the selection stays as it was.
            FindItem(_ObservableCollection)

        End Sub

        ''' <summary>
        ''' Searches only the top level and selects the first name that starts with the typed text;
        ''' StartsWith ignores case. Returns False when nothing matches.
        ''' </summary>
        Private Function FindItem(ByVal Items As ObservableCollection(Of TreeItem)) As Boolean

            For Each item As TreeItem In Items

                ' Selection is requested through the item's own IsSelected rather than through the
                ' tree.
                If item.Name.StartsWith(KeyUpKies, System.StringComparison.OrdinalIgnoreCase) Then
                    item.IsSelected = True
                    Return True
                End If

            Next

            Return False

        End Function

#End Region ' Property

    End Class

End Namespace

#End Region ' ExtTreeView
