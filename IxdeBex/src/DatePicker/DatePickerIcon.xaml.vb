' Wraps an inner picker named CustomPicker and exposes its selected date and its icon-update
' switch as dependency properties of this control. Each property's change callback copies the new
' value onto CustomPicker. The constructor makes this control the picker's data context, so
' bindings inside the picker resolve here. SelectedDate also raises PropertyChanged for those
' bindings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives

Namespace DatePicker
Public Class DatePickerIcon
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The default is read from Now once, when the shared field is initialised. Every instance
    ''' without a set value therefore starts at that same moment, not at its own creation time.
    ''' </summary>
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(DateTime),
        GetType(DatePickerIcon), New FrameworkPropertyMetadata(Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                FrameworkPropertyMetadataOptions.Journal,
                                                                New PropertyChangedCallback(AddressOf SelectedDate_Changed)))

    ''' <summary>
    ''' Going back through the setter with the value just stored raises PropertyChanged without
    ''' starting another callback. The date is then pushed to the inner picker.
    ''' </summary>
    Public Shared Sub SelectedDate_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DatePickerIcon).SelectedDate = e.NewValue
        DirectCast(d, DatePickerIcon).CustomPicker.SelectedDate = e.NewValue
    End Sub


    Public Property SelectedDate As Date
        Get
            Return GetValue(SelectedDateProperty)
        End Get
        Set(value As Date)
            SetValue(SelectedDateProperty, value)
            OnPropertyChanged("SelectedDate")
        End Set
    End Property

    ''' <summary>
    ''' The property is registered under the name IsEndabledUpdateIcon, and XAML and bindings must
    ''' use that exact spelling. It starts as True.
    ''' </summary>
    Public Shared ReadOnly IsEndabledUpdateIconProperty As DependencyProperty = DependencyProperty.Register("IsEndabledUpdateIcon", GetType(Boolean),
        GetType(DatePickerIcon), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.Journal,
                                                                New PropertyChangedCallback(AddressOf UpdateIcon_Changed)))


    Public Property IsEndabledUpdateIcon As Boolean
        Get
            Return GetValue(IsEndabledUpdateIconProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsEndabledUpdateIconProperty, value)
        End Set
    End Property

    Public Shared Sub UpdateIcon_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DatePickerIcon).CustomPicker.UpdateIcon = e.NewValue
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Public Sub New()

        InitializeComponent()
        ' Without this, bindings inside CustomPicker would resolve against whatever data context
        ' this control inherits.
        CustomPicker.DataContext = Me

    End Sub

End Class
End Namespace
