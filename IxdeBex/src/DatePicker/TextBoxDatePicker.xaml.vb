' Hosts a standard DatePicker named DatePicker and keeps its selected date in step with this
' control's SelectedDate dependency property, while keeping a time of day that the calendar alone
' would drop. The constructor merges the Office calendar styles and makes this control the
' picker's data context. Once loaded, the control applies those styles to the calendar inside the
' picker's popup and attaches its handlers. A click opens the drop-down held open, and when the
' pointer leaves the picker's root grid the popup goes back to closing normally.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives


Namespace DatePicker
Public Class TextBoxDatePicker
    Implements INotifyPropertyChanged


    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(DateTime),
           GetType(TextBoxDatePicker), New FrameworkPropertyMetadata(Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                                        FrameworkPropertyMetadataOptions.Journal,
                                                                                        New PropertyChangedCallback(AddressOf SelectedDate_Changed)))

    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Holds the last non-midnight time of day seen in SelectedDate, which is reattached to dates
    ''' that arrive without a time.
    ''' </summary>
    Private _TimeOfDay As TimeSpan
    ''' <summary>
    ''' Guard flag, cleared while the change callback runs so that the property writes it makes do
    ''' not start the callback again.
    ''' </summary>
    Private _CanUpdateSelectedDate As Boolean = True

    Public Shared Sub SelectedDate_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not DirectCast(d, TextBoxDatePicker)._CanUpdateSelectedDate Then Exit Sub
        DirectCast(d, TextBoxDatePicker)._CanUpdateSelectedDate = False

        ' Example: a value at 14:30 stores 14:30. A later pick of another day from the calendar
        ' arrives at midnight and is rebuilt as that day at 14:30. A value set at exactly midnight
        ' therefore keeps the earlier time.
        Dim newValue As Date = e.NewValue
        Dim time As TimeSpan = DirectCast(d, TextBoxDatePicker)._TimeOfDay

        If Not IsNothing(e.NewValue) Then
            If newValue.TimeOfDay <> TimeSpan.Zero Then
                DirectCast(d, TextBoxDatePicker)._TimeOfDay = newValue.TimeOfDay
                time = newValue.TimeOfDay
            End If
        End If

        DirectCast(d, TextBoxDatePicker).SelectedDate = New Date(newValue.Year, newValue.Month, newValue.Day, time.Hours, time.Minutes,
                                                time.Seconds, time.Milliseconds)
        ' Gives the inner picker the combined date and time. Any change that this feeds back into
        ' SelectedDate finds the guard flag down and is dropped.
        DirectCast(d, TextBoxDatePicker).DatePicker.SelectedDate = New Date(newValue.Year, newValue.Month, newValue.Day, time.Hours, time.Minutes,
                                           time.Seconds, time.Milliseconds)

        DirectCast(d, TextBoxDatePicker)._CanUpdateSelectedDate = True

    End Sub

    Public Property SelectedDate As Date
        Get
            Return GetValue(SelectedDateProperty)
        End Get
        Set(value As Date)
            ' Writes made while the change callback is running are dropped.
            If Not _CanUpdateSelectedDate Then Exit Property

            SetValue(SelectedDateProperty, value)
            OnPropertyChanged("SelectedDate")
        End Set
    End Property

    ''' <summary>
    ''' Template parts are looked up by name on each access and are Nothing until the picker's
    ''' template has been applied.
    ''' </summary>
    Private ReadOnly Property CalendarPopup As Popup
        Get
            Return DatePicker.Template.FindName("PART_Popup", DatePicker)
        End Get
    End Property

    Private ReadOnly Property Calendar As System.Windows.Controls.Calendar
        Get
            Return CalendarPopup.Child
        End Get
    End Property

    Private ReadOnly Property DatePickerTextBox As DatePickerTextBox
        Get
            Return DatePicker.Template.FindName("PART_TextBox", DatePicker)
        End Get
    End Property

    Private ReadOnly Property RootGrid As Grid
        Get
            Return DatePicker.Template.FindName("PART_Root", DatePicker)
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        ' The merged dictionary supplies the style keys that the Loaded handler looks up.
        Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/IxdeBex;component/DatePicker/OfficeCalendarStyle.xaml", UriKind.RelativeOrAbsolute)})
        DatePicker.DataContext = Me
    End Sub

    Private Sub TextBoxDatePicker_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Keeps the default look when the template parts are not available. A style key missing
        ' from the resources makes TryFindResource return Nothing.
        If IsNothing(CalendarPopup) Then Exit Sub
        If IsNothing(Calendar) Then Exit Sub

        Calendar.Style = TryFindResource("CalendarStyleOffice")
        Calendar.CalendarDayButtonStyle = TryFindResource("CalendarDayButtonStyleOffice")
        Calendar.CalendarButtonStyle = TryFindResource("CalendarButtonStyleOffice")
        Calendar.CalendarItemStyle = TryFindResource("CalendarItemStyleOffice")

        AddHandler DatePicker.CalendarOpened, AddressOf CalendarOpened
        AddHandler PreviewMouseLeftButtonUp, AddressOf DatePickerTextBox_MouseDown
    End Sub

    Private Sub CalendarOpened(sender As Object, e As RoutedEventArgs)
        ' Removing the handler first leaves exactly one MouseLeave handler on the root grid, even
        ' though CalendarOpened fires every time the calendar opens.
        RemoveHandler RootGrid.MouseLeave, AddressOf RootGrid_MouseLeave
        AddHandler RootGrid.MouseLeave, AddressOf RootGrid_MouseLeave
    End Sub

    Private Sub RootGrid_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        ' Once the pointer has left the picker, the popup can close on the next click outside it.
        If CalendarPopup.StaysOpen Then
            CalendarPopup.StaysOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on any left-button release inside this control and does nothing while the popup is
    ''' already open. StaysOpen is set before opening, so the popup stays up until the pointer
    ''' leaves the root grid, when RootGrid_MouseLeave clears the flag.
    ''' </summary>
    Private Sub DatePickerTextBox_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        If IsNothing(CalendarPopup) Then Exit Sub
        If CalendarPopup.IsOpen Then Exit Sub
        If Not DatePicker.IsDropDownOpen Then
            CalendarPopup.StaysOpen = True
            DatePicker.IsDropDownOpen = True
        End If
    End Sub

End Class
End Namespace
