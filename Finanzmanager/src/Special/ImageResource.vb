Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Imports System.Threading
Imports System.Windows

Namespace Finanzmanager.Special
	''' <summary>
	''' Image control that animates a GIF by showing its decoded frames one after another on a
	''' System.Threading.Timer. The timer callbacks are passed on to the UI thread. The timer is
	''' stopped on Unloaded and created again on Loaded.
	''' </summary>
	Public Class AnimatedGIFViewer
		Inherits System.Windows.Controls.Image

		Private _GIFDecoder As GifBitmapDecoder
		''' <summary>
		''' Its callbacks run on a thread-pool thread, not on the UI thread.
		''' </summary>
		Private _FrameTimer As Timer
		''' <summary>
		''' True while a tick waits for the dispatcher. Ticks that arrive in the meantime are
		''' dropped, not queued.
		''' </summary>
		Private _ShowingFrame As Boolean = False
		Private _FrameIndex As Integer

		''' <summary>
		''' Time between frames in milliseconds, default 10. It shares GIFSource_Changed, so
		''' changing the speed restarts the animation from the first frame.
		''' </summary>
		Public Shared ReadOnly GIFSpeedProperty As DependencyProperty = DependencyProperty.Register("GIFSpeed", GetType(Integer), GetType(AnimatedGIFViewer), New FrameworkPropertyMetadata(10, AddressOf GIFSource_Changed))

		Public Property GIFSpeed() As Integer
			Get
				Return DirectCast(GetValue(GIFSpeedProperty), Integer)
			End Get
			Set(ByVal value As Integer)
				SetValue(GIFSpeedProperty, value)
			End Set
		End Property

#Region "Set Visibility to Collapsed during Load"
		''' <summary>
		''' Copies its value into Visibility. It binds two-way by default and is recorded in the
		''' navigation journal.
		''' </summary>
		Public Shared ReadOnly DynamicVisibilityProperty As DependencyProperty = DependencyProperty.Register("DynamicVisibility", GetType(Visibility), GetType(AnimatedGIFViewer), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, AddressOf ChangeVisibility))

		Private Shared Sub ChangeVisibility(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
			Dim source As AnimatedGIFViewer = sender
			Dim newValue As Visibility = e.NewValue
			source.Visibility = newValue
		End Sub

		Public Property DynamicVisibility() As Visibility
			Get
				Return GetValue(DynamicVisibilityProperty)
			End Get
			Set(ByVal value As Visibility)
				SetValue(DynamicVisibilityProperty, value)
			End Set
		End Property
#End Region

		''' <summary>
		''' A new Uri reloads the decoder and restarts the animation. Nothing stops it and clears
		''' the decoder, leaving the last frame in Source.
		''' </summary>
		Public Shared ReadOnly GIFSourceProperty As DependencyProperty = DependencyProperty.Register("GIFSource", GetType(Uri), GetType(AnimatedGIFViewer), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf GIFSource_Changed)))

		Public Property GIFSource() As Uri
			Get
				Return GetValue(GIFSourceProperty)
			End Get
			Set(ByVal value As Uri)
				SetValue(GIFSourceProperty, value)
			End Set
		End Property

		Private Shared Sub GIFSource_Changed(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
			Dim source As AnimatedGIFViewer = sender
			source.GIFSourceSet()
		End Sub

		Private Sub GIFSourceSet()
			' The old timer is disposed first so that two timers never drive the same control.
			KillCurrentTimer()

			Try
				If IsNothing(GIFSource) Then
					_GIFDecoder = Nothing
				Else
					' A decoder that cannot be created is ignored. With the timer already stopped,
					' the control simply no longer animates.
					_GIFDecoder = New GifBitmapDecoder(GIFSource, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
					_FrameIndex = 0
					' The first frame appears after 200 ms, then every GIFSpeed ms.
					_FrameTimer = New Timer(AddressOf ShowFrame, Nothing, 200, Me.GIFSpeed)
				End If
			Catch ex As Exception
			End Try
		End Sub

		Private Sub ShowFrame(ByVal State As Object)
			If _ShowingFrame Then Return
			_ShowingFrame = True
			' Invoke waits until OnFrameChanged has run on the UI thread, so the flag covers the
			' whole update.
			Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New Action(AddressOf OnFrameChanged))
			_ShowingFrame = False
		End Sub

		Private Sub OnFrameChanged()
			If IsNothing(_GIFDecoder) Then Return
			' With 3 frames, ticks show frames 0, 1 and 2, then the index wraps back to 0.
			Me.Source = _GIFDecoder.Frames.Item(_FrameIndex)
			_FrameIndex = _FrameIndex + 1

			If (_FrameIndex = _GIFDecoder.Frames.Count) Then
				_FrameIndex = 0
			End If
		End Sub

		Private Sub KillCurrentTimer()
			If IsNothing(_FrameTimer) Then Return

			_FrameTimer.Dispose()
			' Reset so that the first tick of the next timer is not skipped.
			_ShowingFrame = False
			_FrameTimer = Nothing
		End Sub

		Private Sub AnimatedGIFViewer_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
			KillCurrentTimer()
		End Sub

		Private Sub AnimatedGIFViewer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
			' Restarts from frame 0 when the control is loaded again. The check avoids a second
			' timer when a property change has already started one.
			If IsNothing(_FrameTimer) Then GIFSourceSet()
		End Sub

	End Class

	''' <summary>
	''' Attached property that lets a binding set a window's DialogResult and so close it.
	''' </summary>
	Public Class DialogResultBehavior

		Public Shared ReadOnly DialogResultProperty As DependencyProperty = DependencyProperty.RegisterAttached("DialogResult", GetType(Boolean?), GetType(DialogResultBehavior), New PropertyMetadata(New PropertyChangedCallback(AddressOf DialogResultPropertyChanged)))

		Private Shared Sub DialogResultPropertyChanged(ByVal dependencyObject As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
			Dim TmpWindow As Window = TryCast(dependencyObject, Window)
			If TmpWindow IsNot Nothing Then
				Try
					' WPF closes a window shown with ShowDialog when DialogResult is set, and
					' throws if the window was not shown as a dialog. In that case the catch
					' closes the window directly.
					TmpWindow.DialogResult = CType(e.NewValue, Boolean?)
					' A window without an Owner is also closed explicitly.
					If IsNothing(TmpWindow.Owner) Then
						TmpWindow.Close()
					End If
				Catch ex As Exception
					TmpWindow.Close()
				End Try
			End If

		End Sub

		''' <summary>
		''' The Get and Set pair is named after the property so XAML can use it as an attached
		''' property.
		''' </summary>
		Public Shared Function GetDialogResult(ByVal childWindow As Window) As Boolean?
			Return childWindow.GetValue(DialogResultProperty)
		End Function

		Public Shared Sub SetDialogResult(ByVal childWindow As Window, ByVal value As Boolean?)
			childWindow.SetValue(DialogResultProperty, value)
		End Sub

	End Class
End Namespace
