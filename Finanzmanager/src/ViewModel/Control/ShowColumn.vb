' Holds a named on/off flag for binding: setting Name or Show raises PropertyChanged, while
' BookingProperty is a plain auto-property that raises no notification.
Imports System.ComponentModel

Namespace Finanzmanager.ViewModel.Control
Public Class ShowColumn
    Implements INotifyPropertyChanged

    Private _Name As String = String.Empty
    Private _Show As Boolean = False

    ''' <summary>
    ''' The setters do not compare old and new values, so every assignment raises the event, even an
    ''' unchanged one.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
            OnPropertyChanged("Name")
        End Set
    End Property
    Public Property Show As Boolean
        Get
            Return Me._Show
        End Get
        Set(ByVal value As Boolean)
            Me._Show = value
            OnPropertyChanged("Show")
        End Set
    End Property
    Public Property BookingProperty As String = String.Empty

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Assigns through the Name setter, so PropertyChanged fires here, before any handler can be
    ''' attached.
    ''' </summary>
    Public Sub New(ByVal Name As String)
        Me.Name = Name
    End Sub

End Class
End Namespace
