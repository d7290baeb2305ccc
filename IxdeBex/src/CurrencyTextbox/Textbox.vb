' A WPF text box for editing a Decimal amount. Its Text is bound to its own Number property
' through a formatted binding, so each keystroke updates Number and each change of Number
' reformats the text. GetNumberBinding builds that binding. OnApplyTemplate applies it, and
' StringFormat_Changed applies it again with the new format. Each build attaches the
' ValidateAmount rule and routes validation errors to TextBox_Error, which keeps HasError up to
' date. Key handlers step over the decimal separator, drop a leading zero and turn minus into a
' sign flip, while the focus handlers select the whole text on entry.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace CurrencyTextbox
Public Class TextBox : Inherits System.Windows.Controls.TextBox : Implements INotifyPropertyChanged

#Region "NotifyPropertyChanged -------------------------------------------------------"
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region

#Region "Validation --------------------------------------------------------------------------------------------------"
    Private Shared HasErrorProperty As DependencyProperty =
        DependencyProperty.Register("HasError", GetType(Boolean), GetType(TextBox),
                                    New FrameworkPropertyMetadata(False,
                                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                    FrameworkPropertyMetadataOptions.Journal))
    Public Property HasError As Boolean
        Get
            Return CBool(GetValue(HasErrorProperty))
        End Get
        Set(Value As Boolean)
            ' PropertyChanged is raised on every call of this setter, even when the value is
            ' unchanged. Values written straight through SetValue or a binding do not pass through
            ' here.
            Call SetValue(HasErrorProperty, Value)
            Call OnPropertyChanged("HasError")
        End Set
    End Property
    ''' <summary>
    ''' Shared by successive TextBox_Error calls: the time of the latest Added event, and each
    ''' distinct sender that still has an error.
    ''' </summary>
    Dim _LastErrorTime As Date
    Dim _ErrorControls As New List(Of Object)
    ''' <summary>
    ''' Handles the Validation.Error events hooked up in GetNumberBinding. A removal within 200 ms
    ''' of the last Added is ignored, which leaves the sender listed and HasError True. For example,
    ''' Added at t followed by Removed at t+150 ms does nothing. A Removed at t+300 ms drops the
    ''' sender and clears HasError once no sender is left.
    ''' </summary>
    Private Sub TextBox_Error(sender As Object, e As ValidationErrorEventArgs)
        If e.Action = ValidationErrorEventAction.Added Then
            Me.HasError = True
            _LastErrorTime = Now
            If _ErrorControls.Contains(sender) = False Then
                _ErrorControls.Add(sender)
            End If
        Else
            Dim elapsedtime As TimeSpan
            elapsedtime = Now.Subtract(_LastErrorTime)
            Select Case elapsedtime
                Case Is < New TimeSpan(0, 0, 0, 0, 200)
                    Exit Sub
                Case Else
                    _ErrorControls.Remove(sender)
                    If _ErrorControls.Count = 0 Then
                        Me.HasError = False
                    End If
            End Select
        End If
    End Sub
#End Region


    Private Shared ReadOnly NumberProperty As DependencyProperty =
        DependencyProperty.Register("Number", GetType(Decimal), GetType(TextBox),
                                    New FrameworkPropertyMetadata(0D,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                  FrameworkPropertyMetadataOptions.Journal))
    Private Shared ReadOnly SetIsFocusedProperty As DependencyProperty =
        DependencyProperty.Register("SetIsFocused", GetType(Boolean), GetType(TextBox),
                                    New FrameworkPropertyMetadata(False,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                  FrameworkPropertyMetadataOptions.Journal,
                                                                  AddressOf SetIsFocused_Changed))
    Private Shared ReadOnly StringFormatProperty As DependencyProperty =
        DependencyProperty.Register("StringFormat", GetType(String), GetType(TextBox),
                                    New FrameworkPropertyMetadata("C",
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                  FrameworkPropertyMetadataOptions.Journal,
                                                                  AddressOf StringFormat_Changed))
    Private Shared ReadOnly AllowNegativeValuesProperty As DependencyProperty =
        DependencyProperty.Register("AllowNegativeValues", GetType(Boolean), GetType(TextBox),
                                                         New FrameworkPropertyMetadata(False,
                                                                                       FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                                       FrameworkPropertyMetadataOptions.Journal))

    ''' <summary>
    ''' The merged dictionary becomes part of this control's own resources, and TryFindResource in
    ''' GetNumberBinding and OnApplyTemplate searches those first.
    ''' </summary>
    Public Sub New()
        Me.Resources.MergedDictionaries.Add(New ResourceDictionary() With {.Source = New Uri("/IxdeBex;component/CurrencyTextbox/TextboxErrorTemplate.xaml", UriKind.RelativeOrAbsolute)})
    End Sub
    
    ''' <summary>
    ''' Taken from the current culture, the same culture the binding formats with through
    ''' ConverterCulture.
    ''' </summary>
    Private ReadOnly Property DecimalSeparator As String
        Get
            Return NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
        End Get
    End Property
    Public Property Number As Decimal
        Get
            Return CDbl(GetValue(NumberProperty))
        End Get
        Set(value As Decimal)
            Call SetValue(NumberProperty, value)
        End Set
    End Property
    Public Property SetIsFocused As Boolean
        Get
            Return CBool(GetValue(SetIsFocusedProperty))
        End Get
        Set(value As Boolean)
            Call SetValue(SetIsFocusedProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Works as a one-shot trigger. True focuses the box and at once resets the property to False,
    ''' so a two-way source can set True again later. The reset re-enters this callback with False,
    ''' which does nothing.
    ''' </summary>
    Private Shared Sub SetIsFocused_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If e.NewValue Then
            CType(d, TextBox).Focus()
            CType(d, TextBox).SetIsFocused = False
        End If
    End Sub

    Public Property StringFormat As String
        Get
            Return CStr(GetValue(StringFormatProperty))
        End Get
        Set(value As String)
            Call SetValue(StringFormatProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Builds a new binding rather than editing the old one, because a Binding cannot be changed
    ''' once it is in use. The new format applies to the current Number straight away.
    ''' </summary>
    Private Shared Sub StringFormat_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, TextBox).StringFormat = CStr(e.NewValue)
        Call BindingOperations.SetBinding(d, TextBox.TextProperty, CType(d, TextBox).GetNumberBinding())
    End Sub

    Public Property AllowNegativeValues As Boolean
        Get
            Return CBool(GetValue(AllowNegativeValuesProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowNegativeValuesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Binds Text to this control's own Number. With UpdateSourceTrigger.PropertyChanged,
    ''' conversion and ValidateAmount run on every keystroke. NotifyOnValidationError makes failures
    ''' raise Validation.Error. The handler is removed before it is added, so repeated calls leave
    ''' only one subscription.
    ''' </summary>
    Private Function GetNumberBinding() As System.Windows.Data.Binding
        Dim Binding As New System.Windows.Data.Binding
        Binding.StringFormat = Me.StringFormat
        Binding.Path = New PropertyPath("Number")
        Binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Binding.RelativeSource = New System.Windows.Data.RelativeSource(RelativeSourceMode.Self)
        Binding.ConverterCulture = CultureInfo.CurrentCulture
        Binding.NotifyOnValidationError = True
        Binding.ValidationRules.Add(New ValidateAmount())
        Validation.SetErrorTemplate(Me, Me.TryFindResource("ErrorValidationTemplate"))
        Validation.RemoveErrorHandler(Me, AddressOf TextBox_Error)
        Validation.AddErrorHandler(Me, AddressOf TextBox_Error)
        Return Binding
    End Function

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' TryFindResource returns Nothing when the key is not found, and that leaves the control
        ' without an explicit style.
        Me.Style = Me.TryFindResource("TextBoxInError")
        Call BindingOperations.SetBinding(Me, TextBox.TextProperty, GetNumberBinding())
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' The separator key inserts nothing and moves the caret one place right. With the caret
        ' just before the separator, typing then goes on in the fraction digits.
        If e.Key = System.Windows.Input.Key.Decimal OrElse
            (e.Key = System.Windows.Input.Key.OemComma AndAlso DecimalSeparator.Equals(",")) Then
            Me.CaretIndex = Me.CaretIndex + 1
            e.Handled = True
        ElseIf (e.Key = System.Windows.Input.Key.NumPad0 OrElse e.Key = System.Windows.Input.Key.D0) Then
            ' When Number is 0 and the caret is at the start, a typed zero would only lead the
            ' text, so the key is swallowed and the caret moves one place right.
            If Me.Number = 0 AndAlso Me.CaretIndex = 0 Then
                Me.CaretIndex = 1
                e.Handled = True
            End If
        ElseIf (e.Key = System.Windows.Input.Key.Subtract OrElse e.Key = System.Windows.Input.Key.OemMinus) AndAlso
            Not AllowNegativeValues Then
            e.Handled = True
        ElseIf (e.Key = System.Windows.Input.Key.Subtract OrElse e.Key = System.Windows.Input.Key.OemMinus) AndAlso
            AllowNegativeValues Then
            ' Minus flips the sign instead of typing a character: 12.5 becomes -12.5, and pressing
            ' it again gives 12.5.
            Me.Number = Me.Number * -1
            e.Handled = True
        End If
    End Sub
    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        ' Selecting everything on entry lets the first keystroke replace the whole amount.
        CType(sender, TextBox).SelectAll()
        e.Handled = True
    End Sub
    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        ' A click on an unfocused box focuses it and is swallowed, so the click cannot place the
        ' caret and undo the SelectAll. Clicks while focused behave normally.
        If Not CType(sender, TextBox).IsKeyboardFocusWithin Then
            CType(sender, TextBox).Focus()
            e.Handled = True
        End If
    End Sub

End Class
#Region "Validation Classes"

Public Class ValidateAmount : Inherits ValidationRule

    ''' <summary>
    ''' Fails for anything IsNumeric rejects, and for any value whose conversion throws, with the
    ''' exception message as the error content. There is no range check, so zero and negative
    ''' amounts pass.
    ''' </summary>
    Public Overrides Function Validate(value As Object, cultureInfo As System.Globalization.CultureInfo) As ValidationResult
        Try
            If Not IsNumeric(value) Then _
              Throw New Exception("Not Numeric!")
            Dim Amount As Decimal
            Amount = CDbl(value)

            Return New ValidationResult(True, "")
        Catch ex As Exception
            Return New ValidationResult(False, ex.Message)
        End Try
    End Function
End Class

#End Region
End Namespace
