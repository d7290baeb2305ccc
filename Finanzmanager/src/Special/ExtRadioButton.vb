' Adds IsCheckedReal, a two-way bindable mirror of IsChecked for RadioButton. The Checked and
' Unchecked handlers push user changes into IsCheckedReal, including a button unchecked because
' another in its group was checked. IsCheckedRealChanged pushes bound values the other way, into
' IsChecked.
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.Special
    Public Class ExtRadioButton
        Inherits RadioButton

        ''' <summary>
        ''' Shared by every instance; it is raised while IsCheckedRealChanged sets IsChecked, so the
        ''' Checked or Unchecked events that follow do not write the value back.
        ''' </summary>
        Private Shared m_bIsChanging As Boolean = False

        Public Sub New()
            MyBase.New()

        End Sub

        Private Sub RadioButtonExtended_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unchecked
            If m_bIsChanging = False Then
                IsCheckedReal = False
            End If

        End Sub

        Private Sub RadioButtonExtended_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Checked
            If m_bIsChanging = False Then
                IsCheckedReal = True
            End If

        End Sub


        Public Property IsCheckedReal() As Boolean?
            Get
                Dim v = [GetValue](IsCheckedRealProperty)
                Return If((v Is Nothing), Nothing, CType(v, Boolean?))
            End Get
            Set(value As Boolean?)
                SetValue(IsCheckedRealProperty, value)
            End Set
        End Property
        Public Shared ReadOnly IsCheckedRealProperty As DependencyProperty = DependencyProperty.Register("IsCheckedReal", GetType(Boolean?), GetType(ExtRadioButton), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Journal + FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf IsCheckedRealChanged)))

        Public Shared Sub IsCheckedRealChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            m_bIsChanging = True
            ' A Nothing value converts to False here, so a null IsCheckedReal unchecks the button.
            CType(d, ExtRadioButton).IsChecked = CType(e.NewValue, Boolean)
            m_bIsChanging = False
        End Sub
    End Class
End Namespace
