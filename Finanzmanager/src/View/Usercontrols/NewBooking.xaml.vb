' Code-behind for the booking entry control that animates the height of the account row: checking
' the transfer box grows it to 90 pixels, unchecking shrinks it to 45, and a data context change
' picks the size from the current checked state. Until Loaded fires, the resize is applied with
' zero duration, so the first layout snaps into place. Pressing Enter runs the save button's
' command, and a text box selects all its text when it gains focus.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports IxdeBex.Helper
Imports System.Windows.Media.Animation
Imports IxdeBex.CurrencyTextbox
Imports IxdeBex.DatePicker
Imports Finanzmanager.Classes.ExtendedControls
Imports Finanzmanager.Classes.Helper.View
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.View.Usercontrols

#Region "NewBooking"
    ''' <summary>
    ''' Interaction logic for NewBooking.xaml
    ''' </summary>
    Partial Public Class NewBooking

        ''' <summary>
        ''' Stays True until Loaded, so ChangeGridLength applies sizes instantly during initial
        ''' setup.
        ''' </summary>
        Private _isOnload As Boolean = True
        ''' <summary>
        ''' A single animation is reused, and its From, To and Duration are overwritten on each
        ''' call.
        ''' </summary>
        Private _LineRowgla As New GridLengthAnimation
        Public Sub New()

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        End Sub

        Private Sub NewBooking_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
            If e.Key = System.Windows.Input.Key.Enter Then
                ' Enter typed while the note box has focus never triggers a save.
                If Not txtNotiz.IsFocused Then
                    If BtnSave.Command.CanExecute(Nothing) Then
                        BtnSave.Command.Execute(BtnSave.CommandParameter)
                        e.Handled = True
                    End If
                End If
            End If
        End Sub

        Private Sub NewBooking_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            _isOnload = False
        End Sub


        Private Sub ChcTransfer_Checked(sender As Object, e As RoutedEventArgs) Handles ChcTransfer.Checked
            ChangeGridLength(90)
        End Sub

        Private Sub ChcTransfer_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles ChcTransfer.DataContextChanged
            If ChcTransfer.IsChecked.GetValueOrDefault Then
                ChangeGridLength(90)
            Else
                ChangeGridLength(45)
            End If
        End Sub

        Private Sub ChcTransfer_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChcTransfer.Unchecked
            ChangeGridLength(45)
        End Sub


        Private Sub ChangeGridLength(SizeTo As Integer)
            ' The animation starts at the row's current height, for example 45 when growing to 90.
            _LineRowgla.From = New GridLength(AccountRow.Height.Value, GridUnitType.Pixel)
            _LineRowgla.To = New GridLength(SizeTo, GridUnitType.Pixel)
            _LineRowgla.Duration = If(_isOnload,
                                      New TimeSpan(0, 0, 0, 0, 0),
                                      New TimeSpan(0, 0, 0, 0, 145))

            ' No animation runs when the row already has the target height, and the Completed
            ' handler is attached only when one starts.
            If Not AccountRow.ActualHeight.Equals(Me._LineRowgla.To.Value) Then
                AddHandler _LineRowgla.Completed, AddressOf ChangeGridLength_Complete
                AccountRow.BeginAnimation(RowDefinition.HeightProperty, _LineRowgla)
            End If
        End Sub

        Private Sub ChangeGridLength_Complete(ByVal Sender As Object, ByVal e As EventArgs)
            Me.IsHitTestVisible = True
            RemoveHandler _LineRowgla.Completed, AddressOf ChangeGridLength_Complete
        End Sub

        Private Sub TextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
            DirectCast(sender, System.Windows.Controls.TextBox).SelectAll()
        End Sub

    End Class
#End Region

End Namespace
