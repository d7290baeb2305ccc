' A DatePicker that merges a calendar style dictionary into its resources and styles the popup's
' Calendar by key each time it opens. When loaded, it narrows the template's second grid column
' and centres the drop-down button.
Imports System.Windows

Namespace DatePicker
Public Class CustomSmallDatePickerControl : Inherits System.Windows.Controls.DatePicker

    Public Sub New()
        Call MyBase.New()
        Call Me.Resources.MergedDictionaries.Add(
            New ResourceDictionary() With {.Source = New Uri("/IxdeBex;component/DatePicker/OfficeCalendarStyle.xaml", UriKind.RelativeOrAbsolute)})
    End Sub

    Private Sub CustomDatePickerControl_CalendarOpened(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.CalendarOpened
        ' Returns without styling when PART_Popup or its child is Nothing.
        Dim MyPopup As System.Windows.Controls.Primitives.Popup = CType(Me.Template.FindName("PART_Popup", Me), System.Windows.Controls.Primitives.Popup)
        If IsNothing(MyPopup) Then Exit Sub
        Dim MyCal As System.Windows.Controls.Calendar = CType(MyPopup.Child, System.Windows.Controls.Calendar)
        If IsNothing(MyCal) Then Exit Sub
        MyCal.Style = Me.TryFindResource("CalendarStyleOffice")
        MyCal.CalendarDayButtonStyle = Me.TryFindResource("CalendarDayButtonStyleOffice")
        MyCal.CalendarButtonStyle = Me.TryFindResource("CalendarButtonStyleOffice")
        MyCal.CalendarItemStyle = Me.TryFindResource("CalendarItemStyleOffice")
    End Sub
    
    Private Sub CustomSmallDatePickerControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Works on named template parts, so it relies on a template with PART_Root and
        ' PART_Button. Item(1) is the second column, so the grid must define at least two. That
        ' column is fixed at 28 device-independent pixels, and the button is centred within it.
        Dim MyGrid As System.Windows.Controls.Grid = CType(Me.Template.FindName("PART_Root", Me),System.Windows.Controls.Grid)
        If Not IsNothing(MyGrid) Then
            Dim MyColumn As System.Windows.Controls.ColumnDefinition = CType(MyGrid.ColumnDefinitions.Item(1),System.Windows.Controls.ColumnDefinition)
            If Not IsNothing(MyColumn) Then
                MyColumn.Width = New System.Windows.GridLength(28)
            End If
        End If
        Dim MyButton As System.Windows.Controls.Button = CType(Me.Template.FindName("PART_Button", Me),System.Windows.Controls.Button)
        If Not IsNothing(MyButton) Then
            MyButton.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        End If
    End Sub
End Class
End Namespace
