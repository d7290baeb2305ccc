' Shows an animated GIF in a WPF Image by decoding every frame of the file at GIFSource and
' swapping Source on a timer. A change to GIFSource or GIFSpeed rebuilds the decoder and a
' System.Threading.Timer. Each tick arrives on a pool thread and queues the frame step to the
' control's dispatcher. Unloaded stops the timer and Loaded starts it again from the first frame.
' DynamicVisibility copies its value into the inherited Visibility.
#Region " Imports "

Imports System.Windows.Controls
Imports System.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Security

#End Region ' Imports

#Region " AnimatedGIFViewer "

Namespace Finanzmanager.Classes.ExtendedControls

    Public Class AnimatedGIFViewer
        Inherits System.Windows.Controls.Image
        Implements IDisposable

#Region "DependencyProperty"

#Region "GIFSpeed"

        ''' <summary>
        ''' Timer period in milliseconds, 10 by default; a change runs the same rebuild as a new
        ''' source, so the animation restarts at frame 0 with the new period.
        ''' </summary>
        Public Shared ReadOnly GIFSpeedProperty As DependencyProperty = DependencyProperty.Register("GIFSpeed", GetType(Int32), GetType(AnimatedGIFViewer), New FrameworkPropertyMetadata(10, AddressOf GIFSource_Changed))

#End Region

#Region "Visibility"

        ''' <summary>
        ''' Values flow one way, into Visibility through ChangeVisibility; a Visibility set
        ''' elsewhere is not copied back here.
        ''' </summary>
        Public Shared ReadOnly DynamicVisibilityProperty As DependencyProperty = _
         DependencyProperty.Register("DynamicVisibility", _
         GetType(System.Windows.Visibility), _
         GetType(AnimatedGIFViewer), _
         New FrameworkPropertyMetadata( _
          System.Windows.Visibility.Visible, _
          FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, _
          AddressOf ChangeVisibility))

#End Region

#Region "GIFSource"

        ''' <summary>
        ''' Setting Nothing stops the animation and clears the decoder but leaves the last frame in
        ''' Source.
        ''' </summary>
        Public Shared ReadOnly GIFSourceProperty As DependencyProperty = DependencyProperty.Register("GIFSource", GetType(Uri), GetType(AnimatedGIFViewer), New FrameworkPropertyMetadata(Nothing, AddressOf GIFSource_Changed))

#End Region

#End Region ' DependencyProperty

#Region "Constructor"

        Sub New()
        End Sub

#End Region ' Constructor

#Region "Property"

        Public Property GIFSpeed() As Int32
            Get

                Return DirectCast(GetValue(GIFSpeedProperty), Int32)

            End Get
            Set(ByVal value As Int32)

                SetValue(GIFSpeedProperty, value)

            End Set
        End Property

        Private Shared Sub ChangeVisibility(ByVal sender As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
            Dim viewer As AnimatedGIFViewer = DirectCast(sender, AnimatedGIFViewer)
            viewer.Visibility = e.NewValue
        End Sub

        Public Property DynamicVisibility() As System.Windows.Visibility
            Get
                Return CByte(GetValue(AnimatedGIFViewer.DynamicVisibilityProperty))
            End Get
            Set(ByVal value As System.Windows.Visibility)
                SetValue(AnimatedGIFViewer.DynamicVisibilityProperty, value)
            End Set
        End Property

        Public Property GIFSource() As Uri
            Get

                Return GetValue(GIFSourceProperty)

            End Get
            Set(ByVal value As Uri)

                SetValue(GIFSourceProperty, value)

            End Set
        End Property

#End Region ' Property

#Region "sub"

        ''' <summary>
        ''' Holds every frame of the current GIF; Nothing means there is nothing to show, which
        ''' OnFrameChanged checks.
        ''' </summary>
        Private _GIFDecoder As GifBitmapDecoder

        Private _FrameTimer As Timer

        Private _ShowingFrame As Boolean = False

#End Region ' SubItem

#Region "Private"

        Private _FrameIndex As Int32

        Private Shared Sub GIFSource_Changed(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            DirectCast(sender, AnimatedGIFViewer).GIFSourceSet()

        End Sub

        Private Sub GIFSourceSet()

            KillCurrentTimer()

            ' A decoder or timer failure is swallowed: the old timer is already gone, so the
            ' control simply stops animating.
            Try
                If (IsNothing(GIFSource)) Then
                    _GIFDecoder = Nothing
                Else
                    _GIFDecoder = New GifBitmapDecoder(GIFSource, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.[Default])
                    _FrameIndex = 0
                    ' First tick after 200 ms, then every GIFSpeed ms; with GIFSpeed 100 the
                    ' frames change at 200, 300 and 400 ms. A GIFSpeed of 0 makes the timer fire
                    ' once, so only the first frame appears.
                    _FrameTimer = New Timer(AddressOf ShowFrame, Nothing, 200, GIFSpeed)
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Runs on a pool thread. Dispatcher.BeginInvoke queues OnFrameChanged, and the
        ''' flag drops ticks that arrive while a frame is still pending.
        ''' </summary>
        Private Sub ShowFrame(ByVal State As Object)

            If _ShowingFrame Then Return

            _ShowingFrame = True
            ' Source belongs to the UI thread, so the frame step is posted to the control's
            ' Dispatcher instead of being run here.
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(AddressOf OnFrameChanged))

        End Sub

        Private Sub OnFrameChanged()

            ' Cleared before the Nothing check so a tick queued after the decoder was dropped
            ' cannot leave the flag set for good.
            _ShowingFrame = False
            If IsNothing(_GIFDecoder) Then Return
            Source = _GIFDecoder.Frames(_FrameIndex)

            _FrameIndex += 1

            ' Wrap-around: with 3 frames the index runs 0, 1, 2 and then goes from 3 back to 0.
            If _FrameIndex = _GIFDecoder.Frames.Count Then
                _FrameIndex = 0
            End If

        End Sub

        Private Sub KillCurrentTimer()

            If Not IsNothing(_FrameTimer) Then
                Dim _handle As [AutoResetEvent] = New AutoResetEvent(False)

                _FrameTimer.Dispose(_handle)

                If _handle.WaitOne(1000) Then _handle.Close()
                ' Reset so the first tick of a following timer is not dropped by a flag left over
                ' from the old one.
                _ShowingFrame = False
                _FrameTimer = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Stops the animation. Loading again restarts it.
        ''' </summary>
        Private Sub AnimatedGIFViewer_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

            KillCurrentTimer()

        End Sub

        Private Sub AnimatedGIFViewer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

            ' After Unloaded the timer is Nothing, so reloading rebuilds from GIFSource and starts
            ' at frame 0; a load while a timer is running changes nothing.
            If IsNothing(_FrameTimer) Then GIFSourceSet()

        End Sub

#End Region ' Private

#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Unlike KillCurrentTimer, this does not wait for callbacks that are already
                    ' running.
                    If Not IsNothing(_FrameTimer) Then
                        _FrameTimer.Dispose()
                    End If

                End If
                ' With no decoder, any OnFrameChanged still in the queue returns without touching
                ' Source.
                _GIFDecoder = Nothing
                _FrameIndex = 0
            End If
            Me.disposedValue = True
        End Sub

#Region "IDisposable Support"
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class

End Namespace

#End Region '  AnimatedGIFViewer
