' A user control around an inner control named OfficeCalenderControl that exposes a nullable
' SelectedDate dependency property. Each change of SelectedDate raises SelectedDateChanged and
' PropertyChanged, then copies the value into the inner control. The inner control takes this
' object as its DataContext, a Today button sets its date, and the button caption is chosen from
' the installed UI culture.
Imports System.ComponentModel
Imports System.Windows

Namespace DatePicker
Public Class Calendar : Implements INotifyPropertyChanged

    Public Shared Sub SelectedDate_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' SelectedDateChanged and PropertyChanged are raised here for setter-driven and
        ' binding-driven changes alike. SetValue with an equal value does not re-enter this callback.
        CType(d, Calendar).RaiseSelectedDateChanged(CType(e.NewValue, DateTime?))
        ' The inner control is updated after the events, so SelectedDateChanged handlers still
        ' find its previous date there.
        CType(d, Calendar).OfficeCalenderControl.SelectedDate = CType(e.NewValue, DateTime?)
    End Sub

    Public Sub New()
        ' The comparison ignores case, and only the de-DE name gets the German caption.
        ' CmdTodayContent has no change notification, so it is set before InitializeComponent
        ' builds the controls.
        Me.CmdTodayContent = If(UCase(Globalization.CultureInfo.InstalledUICulture.Name) = UCase("de-DE"),
                                "Heute",
                                "Today")
        Call InitializeComponent()
        ' Bindings in the inner control resolve their paths against this object.
        Me.OfficeCalenderControl.DataContext = Me
    End Sub

    Public Property CmdTodayContent As String

    Private Shared ReadOnly SelectedDateProperty As DependencyProperty =
    DependencyProperty.Register("SelectedDate", GetType(DateTime?), GetType(Calendar),
                                New FrameworkPropertyMetadata(Nothing,
                                                              FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                              FrameworkPropertyMetadataOptions.Journal,
                                                              AddressOf Calendar.SelectedDate_Changed))

    Public Delegate Sub SelectedDateChangedEventHandler(Sender As Object, SelectedDate As DateTime?)
    Public Event SelectedDateChanged As SelectedDateChangedEventHandler

    Public Property SelectedDate As DateTime?
        Get
            Return GetValue(SelectedDateProperty)
        End Get
        Set(value As DateTime?)
            Call SetValue(SelectedDateProperty, value)
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Private Sub RaiseSelectedDateChanged(value As DateTime?)
        RaiseEvent SelectedDateChanged(Me, value)
        Call OnPropertyChanged("SelectedDate")
    End Sub

    Private Sub PART_Today_Click(sender As Object, e As RoutedEventArgs)
        ' Now carries the time of day as well as the date.
        Me.OfficeCalenderControl.SelectedDate = Now
    End Sub
End Class
End Namespace
