' Rebinds a text box's Text to the SelectedDate of the nearest enclosing DatePicker and formats it
' with a string format held in a dependency property. Setting the format, from code or through a
' binding, runs the setter, which replaces the existing Text binding. A text box whose Text has no
' binding yet is left untouched.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace DatePicker
Public Class CustomDatePickerTextBox
    Inherits TextBox


    Private Shared ReadOnly ContentStringFormatProperty As DependencyProperty = DependencyProperty.Register("ContentStringFormat", GetType(String),
            GetType(CustomDatePickerTextBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                                        FrameworkPropertyMetadataOptions.Journal,
                                                                                        New PropertyChangedCallback(AddressOf ContentStringFormat_Changed)))

    ''' <summary>
    ''' WPF writes bound or styled values through SetValue without calling the setter, so this
    ''' callback routes them back through the setter to rebuild the binding. The repeated SetValue
    ''' carries the same value and raises no further callback. Null values are ignored.
    ''' </summary>
    Public Shared Sub ContentStringFormat_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If IsNothing(e.NewValue) Then Exit Sub
        DirectCast(d, CustomDatePickerTextBox).ContentStringFormat = e.NewValue.ToString
    End Sub

    Public Property ContentStringFormat As String
        Get
            Return GetValue(ContentStringFormatProperty)
        End Get
        Set(value As String)
            SetValue(ContentStringFormatProperty, value)
            Me.SetContentStringFormat()
        End Set
    End Property

    Private Sub SetContentStringFormat()
        ' Only a text box whose Text is already bound gets the formatted binding. Ancestor level 1
        ' picks the closest DatePicker above it.
        Dim exp As BindingExpression = GetBindingExpression(TextBox.TextProperty)
        If IsNothing(exp) Then Exit Sub

        Dim bind As New Binding
        bind.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(System.Windows.Controls.DatePicker), 1)
        bind.Path = New PropertyPath("SelectedDate")
        bind.StringFormat = ContentStringFormat

        Me.SetBinding(TextBox.TextProperty, bind)
    End Sub

End Class
End Namespace
