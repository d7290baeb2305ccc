' A WPF DatePicker that merges a calendar style dictionary into its own resources. Each time the
' drop-down opens, it styles the popup's Calendar with four styles looked up by key.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Namespace DatePicker
Public Class CustomDatePicker : Inherits System.Windows.Controls.DatePicker

    Public Sub New()
        Call MyBase.New()
        Call Me.Resources.MergedDictionaries.Add(
            New ResourceDictionary() With {.Source = New Uri("/IxdeBex;component/DatePicker/OfficeCalendarStyle.xaml", UriKind.RelativeOrAbsolute)})
    End Sub

    Private Sub CustomDatePickerControl_CalendarOpened(sender As Object, e As RoutedEventArgs) Handles Me.CalendarOpened
        ' Runs on every opening, so the styles are set again each time. If PART_Popup or its child
        ' is Nothing, the method returns without styling.
        Dim MyPopup As Popup = CType(Me.Template.FindName("PART_Popup", Me), Popup)
        If IsNothing(MyPopup) Then Exit Sub
        Dim MyCal As System.Windows.Controls.Calendar = CType(MyPopup.Child, System.Windows.Controls.Calendar)
        If IsNothing(MyCal) Then Exit Sub
        MyCal.Style = Me.TryFindResource("CalendarStyleOffice")
        MyCal.CalendarDayButtonStyle = Me.TryFindResource("CalendarDayButtonStyleOffice")
        MyCal.CalendarButtonStyle = Me.TryFindResource("CalendarButtonStyleOffice")
        MyCal.CalendarItemStyle = Me.TryFindResource("CalendarItemStyleOffice")
    End Sub
End Class
End Namespace
