' Extends the WPF ComboBox so text arriving through EditSourceByText can become a new list entry.
' A change callback waits until the text has exactly EditByWhenLenghtEqual characters and then
' looks for it in the bound ItemsSource. When UseLimit is set, it also checks the text against the
' inclusive range from LowerLimit to UpperLimit. If the text passes, the callback appends it and
' assigns it as SelectedValue. The nested comparer lets typed text match existing Integer entries
' by their string form.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.Special
    Public Class ExtComboBox
        Inherits ComboBox

        ''' <summary>
        ''' Backs the CLR wrapper below; the TextChanged callback only reacts to values set through
        ''' EditSourceByTextProperty, for example by a binding or in XAML.
        ''' </summary>
        Private _EditSourceByText

        Property EditSourceByText As Object
            Get
                Return Me._EditSourceByText
            End Get
            Set(value As Object)
                Me._EditSourceByText = value
            End Set
        End Property
        Public Shared ReadOnly EditSourceByTextProperty As DependencyProperty = DependencyProperty.Register("EditSourceByText", GetType(Object), GetType(ExtComboBox), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.Journal, New PropertyChangedCallback(AddressOf TextChanged)))

        ''' <summary>
        ''' Text length that triggers the check; shorter or longer text is ignored, so with 4 only
        ''' text of exactly four characters can add an entry.
        ''' </summary>
        Property EditByWhenLenghtEqual As Integer
            Get
                Return CType(Me.GetValue(EditByWhenLenghtEqualProperty), Integer)
            End Get
            Set(value As Integer)
                Me.SetValue(EditByWhenLenghtEqualProperty, value)
            End Set
        End Property
        Public Shared ReadOnly EditByWhenLenghtEqualProperty As DependencyProperty = DependencyProperty.Register("EditByWhenLenghtEqual", GetType(Integer), GetType(ExtComboBox))

        Property UpperLimit As Integer
            Get
                Return CType(Me.GetValue(UpperLimitProperty), Integer)
            End Get
            Set(value As Integer)
                Me.SetValue(UpperLimitProperty, value)
            End Set
        End Property
        Public Shared ReadOnly UpperLimitProperty As DependencyProperty = DependencyProperty.Register("UpperLimit", GetType(Integer), GetType(ExtComboBox))

        Property LowerLimit As Integer
            Get
                Return CType(Me.GetValue(LowerLimitProperty), Integer)
            End Get
            Set(value As Integer)
                Me.SetValue(LowerLimitProperty, value)
            End Set
        End Property
        Public Shared ReadOnly LowerLimitProperty As DependencyProperty = DependencyProperty.Register("LowerLimit", GetType(Integer), GetType(ExtComboBox))

        Property UseLimit As Boolean
            Get
                Return CType(Me.GetValue(UseLimitProperty), Boolean)
            End Get
            Set(value As Boolean)
                Me.SetValue(UseLimitProperty, value)
            End Set
        End Property
        Public Shared ReadOnly UseLimitProperty As DependencyProperty = DependencyProperty.Register("UseLimit", GetType(Boolean), GetType(ExtComboBox))


        Private Shared Sub TextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            If Len(e.NewValue) = CType(d, ExtComboBox).EditByWhenLenghtEqual Then
                ' ItemsSource must be an ObservableCollection(Of Object); any other collection
                ' type makes this cast throw, and a missing source leaves col as Nothing.
                Dim col As ObservableCollection(Of Object) = CType(CType(d, ExtComboBox).ItemsSource, ObservableCollection(Of Object))
                Dim list As IEqualityComparer(Of Object) = New ListComparer()
                If Not col.Contains(e.NewValue, list) Then
                    ' Example with UseLimit True, LowerLimit 1900 and UpperLimit 2100: "2024"
                    ' passes and is added, while "1850" and "20a4" leave without changing the
                    ' list.
                    If CType(d, ExtComboBox).UseLimit Then
                        If Not IsNumeric(e.NewValue) Then
                            Exit Sub
                        ElseIf CType(e.NewValue, Integer) < CType(d, ExtComboBox).LowerLimit Then
                            Exit Sub
                        ElseIf CType(e.NewValue, Integer) > CType(d, ExtComboBox).UpperLimit Then
                            Exit Sub
                        End If
                    End If
                    ' Numeric text is stored as Integer; other text is stored as typed.
                    If IsNumeric(e.NewValue) Then
                        col.Add(CType(e.NewValue, Integer))
                    Else
                        col.Add(e.NewValue)
                    End If
                    ' Assigns the text itself, not the Integer stored for numeric input.
                    CType(d, ExtComboBox).SelectedValue = e.NewValue
                End If

            End If

        End Sub

        ''' <summary>
        ''' Compares an item by converting it to String first, so an Integer entry 42 equals the
        ''' typed text "42"; GetHashCode returns 0 for every object, leaving all distinctions to
        ''' Equals.
        ''' </summary>
        Private Class ListComparer
            Implements System.Collections.Generic.IEqualityComparer(Of Object)


            Function Equals1(x As Object, y As Object) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Object).Equals
                If CType(x, String).Equals(y) Then
                    Return True
                Else
                    Return False
                End If

            End Function

            Function GetHashCode1(obj As Object) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Object).GetHashCode

                Return 0
            End Function
        End Class
    End Class
End Namespace
