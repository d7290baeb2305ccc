' Attached Stretch property that makes a ListView's auto-width GridView columns share the space
' left over by fixed-width columns. Setting the property triggers its coercion callback, which
' hooks Loaded and SizeChanged. Both events lead to SetColumnWidths, which recalculates on each
' resize once the list has loaded.
Imports System.Windows.Controls
Imports System.Windows
Namespace Finanzmanager.Special
    Public Class ListviewColumnStrech
        Inherits DependencyObject
        Public Shared ReadOnly StretchProperty As DependencyProperty = DependencyProperty.RegisterAttached("Stretch", GetType(Boolean), GetType(ListviewColumnStrech), New UIPropertyMetadata(True, Nothing, New CoerceValueCallback(AddressOf OnCoerceStretch)))

        Public Shared Function GetStretch(obj As DependencyObject) As Boolean
            Return CBool(obj.GetValue(StretchProperty))
        End Function

        Public Shared Sub SetStretch(obj As DependencyObject, value As Boolean)
            obj.SetValue(StretchProperty, value)
        End Sub

        ''' <summary>
        ''' Runs when Stretch is set on an element; the value passes through unchanged, so True and
        ''' False both hook the events, and non-ListView targets throw.
        ''' </summary>
        Public Shared Function OnCoerceStretch(source As DependencyObject, value As Object) As Object

            Dim lv As ListView = TryCast(source, ListView)
            If lv Is Nothing Then
                Throw New ArgumentException("This property may only be used on ListViews")
            End If

            AddHandler lv.Loaded, AddressOf lv_Loaded
            AddHandler lv.SizeChanged, AddressOf lv_SizeChanged

            Return value
        End Function

        Private Shared Sub lv_Loaded(sender As Object, e As RoutedEventArgs)
            Dim lv As ListView = TryCast(sender, ListView)
            SetColumnWidths(lv)
        End Sub

        Private Shared Sub lv_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            Dim lv As ListView = TryCast(sender, ListView)
            ' Resizes before loading are skipped; the Loaded handler performs the first pass.
            If lv.IsLoaded Then
                SetColumnWidths(lv)
            End If
        End Sub

        Private Shared Sub SetColumnWidths(listView As ListView)
            ' The stretched columns are cached in the ListView's Tag after the first pass, because
            ' once widths are assigned they no longer look automatic; Tag must not be used for
            ' anything else on a stretched ListView.
            Dim manualWidths As List(Of GridViewColumn) = TryCast(listView.Tag, List(Of GridViewColumn))

            Dim totalFixedWidth As Double = 0.0
            Dim gv As GridView = TryCast(listView.View, GridView)
            If gv IsNot Nothing Then

                If manualWidths Is Nothing Then
                    manualWidths = New List(Of GridViewColumn)()
                    For Each col As GridViewColumn In gv.Columns
                        ' Auto width is NaN, and NaN fails every comparison, so this picks columns
                        ' without a set width.
                        If Not col.Width >= 0 Then
                            manualWidths.Add(col)
                        Else
                            totalFixedWidth += col.ActualWidth
                        End If
                    Next
                Else
                    For Each col As GridViewColumn In gv.Columns
                        If Not manualWidths.Contains(col) Then
                            totalFixedWidth += col.ActualWidth
                        End If
                    Next
                End If


                Dim marginOrPaddingSumm As Decimal = 10
                If manualWidths.Count > 0 Then
                    marginOrPaddingSumm = marginOrPaddingSumm / manualWidths.Count
                End If

                For Each col As GridViewColumn In manualWidths
                    ' Example: ActualWidth 600, one fixed column 100 wide and two stretched
                    ' columns give newWidth 250 and a margin of 10 / 2 = 5, so each column gets
                    ' 250 - 5 - 19 = 226; results below 0 are clamped to 0.
                    Dim newWidth As Double = (listView.ActualWidth - totalFixedWidth) / manualWidths.Count
                    If newWidth >= 1 Then


                        col.Width = If(newWidth - Convert.ToDouble(marginOrPaddingSumm) - 19 < 0, 0, newWidth - Convert.ToDouble(marginOrPaddingSumm) - 19)
                    End If
                Next
                listView.Tag = manualWidths
            End If
        End Sub
    End Class
End Namespace
