' A DatePicker that exposes a date for an icon display, SelectedDate4Icon, worked out from
' SelectedDate and the UpdateIcon switch. SelectedDateChanged raises PropertyChanged for both
' SelectedDate4Icon and SelectedDate so bindings refresh. Each time the calendar opens, the
' popup's Calendar gets four styles looked up by key; this class merges no dictionary itself, so
' those keys must resolve from ancestors or application resources.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace DatePicker
Class CustomPicker : Inherits System.Windows.Controls.DatePicker : Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Shared ReadOnly UpdateIconProperty As DependencyProperty =
        DependencyProperty.Register("UpdateIcon", GetType(Boolean), GetType(DatePickerIcon), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.[Journal], New PropertyChangedCallback(AddressOf UpdateIcon_Changed)))
    ''' <summary>
    ''' If true, then the Icon will display the selectedDate (or today, if SelectedDate is Nothing), if false it will display the today
    ''' </summary>
    Public Property UpdateIcon As Boolean
        Get
            Return CBool(GetValue(UpdateIconProperty))
        End Get
        Set(value As Boolean)
            SetValue(UpdateIconProperty, value)
        End Set
    End Property
    Private Shared Sub UpdateIcon_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Writes the new value back to the same property.
        CType(d, CustomPicker).UpdateIcon = CType(e.NewValue, Boolean)

    End Sub

    Public Shared ReadOnly SelectedDate4IconProperty As DependencyProperty =
        DependencyProperty.Register("SelectedDate4Icon", GetType(Date), GetType(DatePickerIcon))
    ''' <summary>
    ''' This is the Icon Date, if it is nothing then it will return now,if UpdateIcon is False then it always returns Now, otherwise it returns SelectedDate
    ''' </summary>
    Public ReadOnly Property SelectedDate4Icon As Date
        Get
            ' Computed on each read rather than taken from SelectedDate4IconProperty. With no
            ' selection, or with UpdateIcon False, the result is Now, time of day included. Only
            ' UpdateIcon True with a date selected returns that date.
            If IsNothing(Me.SelectedDate) Then
                Return Now
            Else
                Dim ReturnDate As Date?
                If Not UpdateIcon Then
                    ReturnDate = Now
                Else
                    ReturnDate = Me.SelectedDate
                End If
                Return CType(ReturnDate, Date)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Changing UpdateIcon raises no PropertyChanged for SelectedDate4Icon, so bindings see its
    ''' effect only after the next date change.
    ''' </summary>
    Public Sub SelectedChanged() Handles Me.SelectedDateChanged
        Call OnPropertyChanged("SelectedDate4Icon")
        Call OnPropertyChanged("SelectedDate")
    End Sub

    Protected Overrides Sub OnCalendarOpened(ByVal e As System.Windows.RoutedEventArgs)
        ' The base call comes first, so the normal opening behaviour runs before the restyling. A
        ' missing popup or child ends the method early.
        MyBase.OnCalendarOpened(e)
        Dim MyPopup As Primitives.Popup = CType(Me.Template.FindName("PART_Popup", Me), Primitives.Popup)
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
