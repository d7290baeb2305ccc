' Lets a view model move keyboard focus to a TextBox by binding SetIsFocused: when the value
' changes to True, the callback calls Focus on the box.
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.Special
    Public Class ExtTextBox
        Inherits TextBox

        Public Shared ReadOnly SetIsFocusedProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register("SetIsFocused", GetType(Boolean?), GetType(ExtTextBox), New System.Windows.FrameworkPropertyMetadata(False, System.Windows.FrameworkPropertyMetadataOptions.Journal + System.Windows.FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New System.Windows.PropertyChangedCallback(AddressOf SetIsFocusedChange)))

        Property SetIsFocused As Boolean
            Get
                Return CBool(Me.GetValue(SetIsFocusedProperty))
            End Get
            Set(value As Boolean)
                Me.SetValue(SetIsFocusedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Runs only on an actual change, so the bound value must return to False before another
        ''' True can focus the box again.
        ''' </summary>
        Public Shared Sub SetIsFocusedChange(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            If e.NewValue Then
                CType(d, ExtTextBox).Focus()
            End If

        End Sub
    End Class
End Namespace
