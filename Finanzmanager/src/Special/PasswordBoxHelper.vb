' Makes a PasswordBox's text bindable through an attached Password property, since
' PasswordBox.Password itself is a plain CLR property. Setting Attach to True subscribes
' PasswordChanged, so typed text is copied into the attached property. A new bound value flows
' back into the box through OnPasswordPropertyChanged. The private IsUpdating flag marks the first
' direction so the second does not overwrite the box while the user types.
Imports System.Windows.Controls, System.Windows

Namespace Finanzmanager.Special
    Public NotInheritable Class PasswordBoxHelper


            Public Shared ReadOnly PasswordProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("Password",
                      GetType(String), GetType(PasswordBoxHelper),
                      New FrameworkPropertyMetadata(String.Empty,
                          AddressOf OnPasswordPropertyChanged))


            Public Shared ReadOnly AttachProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("Attach",
                      GetType(Boolean), GetType(PasswordBoxHelper),
                          New PropertyMetadata(False, AddressOf Attach))


            Private Shared ReadOnly IsUpdatingProperty As DependencyProperty =
                    DependencyProperty.RegisterAttached("IsUpdating",
                      GetType(Boolean), GetType(PasswordBoxHelper))

            ''' <summary>
            ''' Only Shared members are used; the private constructor prevents instances.
            ''' </summary>
            Private Sub New()
            End Sub

            Public Shared Sub SetAttach(dp As DependencyObject, value As Boolean)
                dp.SetValue(AttachProperty, value)
            End Sub


            Public Shared Function GetAttach(dp As DependencyObject) As Boolean
                Return CBool(dp.GetValue(AttachProperty))
            End Function


            Public Shared Function GetPassword(dp As DependencyObject) As String
                Return DirectCast(dp.GetValue(PasswordProperty), String)
            End Function

            Public Shared Sub SetPassword(dp As DependencyObject, value As String)
                dp.SetValue(PasswordProperty, value)
            End Sub

            Private Shared Function GetIsUpdating(dp As DependencyObject) As Boolean
                Return CBool(dp.GetValue(IsUpdatingProperty))
            End Function

            Private Shared Sub SetIsUpdating(dp As DependencyObject, value As Boolean)
                dp.SetValue(IsUpdatingProperty, value)
            End Sub

            ''' <summary>
            ''' Must only be attached to a PasswordBox, since any other target leaves passwordBox as
            ''' Nothing and the handler calls fail. The handler is detached while writing, so
            ''' setting Password does not cause a PasswordChanged round trip. It is reattached
            ''' afterwards whether or not Attach is set.
            ''' </summary>
            Private Shared Sub OnPasswordPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
                Dim passwordBox As PasswordBox = TryCast(sender, PasswordBox)

                RemoveHandler passwordBox.PasswordChanged, AddressOf PasswordChanged

                If Not GetIsUpdating(passwordBox) Then
                    passwordBox.Password = DirectCast(e.NewValue, String)

                End If
                AddHandler passwordBox.PasswordChanged, AddressOf PasswordChanged
            End Sub

            Private Shared Sub Attach(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
                Dim passwordBox As PasswordBox = TryCast(sender, PasswordBox)

                If passwordBox Is Nothing Then
                    Return
                End If

                ' Removing the old subscription before adding a new one keeps at most one handler
                ' when Attach flips.
                If CBool(e.OldValue) Then
                    RemoveHandler passwordBox.PasswordChanged, AddressOf PasswordChanged
                End If

                If CBool(e.NewValue) Then
                    AddHandler passwordBox.PasswordChanged, AddressOf PasswordChanged
                End If
            End Sub

            Private Shared Sub PasswordChanged(sender As Object, e As RoutedEventArgs)
                Dim passwordBox As PasswordBox = TryCast(sender, PasswordBox)

                ' IsUpdating is True only during this write, telling OnPasswordPropertyChanged to
                ' skip copying the same text back into the box.
                SetIsUpdating(passwordBox, True)
                SetPassword(passwordBox, passwordBox.Password)
                SetIsUpdating(passwordBox, False)
            End Sub

        End Class
End Namespace
