' Bindable bank-account record whose setters each store a value and raise PropertyChanged. The
' copy constructor writes the backing fields directly, so copying raises no events. The event is
' declared Private, so listeners reach it only through the INotifyPropertyChanged interface, which
' is the route WPF bindings take.
Imports System.ComponentModel

Namespace Finanzmanager.Model
Public Class BankAccount
    Implements INotifyPropertyChanged

    Sub New()

    End Sub

    ''' <summary>
    ''' Reads StartDate through its getter, so the copy gets the source date at midnight rather than
    ''' the time of day stored in the source's field.
    ''' </summary>
    Sub New(Value As BankAccount)
        With Value
            _ID = .ID
            _IsDefault = .IsDefault
            _Name = .Name
            _StartDate = .StartDate
            _StartBalance = .StartBalance
            _UserID = .UserID
            _Notice = .Notice
            _IsBalance = .IsBalance
        End With
    End Sub

    Private Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' ID and UserID start at -1, not 0. A new StartDate is the moment of construction, including
    ''' the time of day.
    ''' </summary>
    Private _ID As Integer = -1
    Private _Name As String = String.Empty
    Private _StartBalance As Decimal = Decimal.Zero
    Private _StartDate As Date = Now()
    Private _UserID As Integer = -1
    Private _IsDefault As Boolean = False
    Private _IsBalance As Boolean = False
    Private _Notice As String = String.Empty

    Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
            OnPropertyChanged("ID")
        End Set
    End Property

    Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Property StartBalance() As Decimal
        Get
            Return _StartBalance
        End Get
        Set(value As Decimal)
            _StartBalance = value
            OnPropertyChanged("StartBalance")
        End Set
    End Property

    Property StartDate() As Date
        Get
            ' Drops the time by turning the value into a short date string in the current culture
            ' and parsing it back. A value stored at 14:30 comes back at 00:00 of the same day,
            ' while the field itself keeps 14:30.
            Return CDate(_StartDate.ToShortDateString)
        End Get
        Set(value As Date)
            _StartDate = value
            OnPropertyChanged("StartDate")
        End Set
    End Property

    Property UserID() As Integer
        Get
            Return _UserID
        End Get
        Set(value As Integer)
            _UserID = value
            OnPropertyChanged("UserID")
        End Set
    End Property

    Property IsDefault As Boolean
        Get
            Return _IsDefault
        End Get
        Set(ByVal value As Boolean)
            _IsDefault = value
            OnPropertyChanged("IsDefault")
        End Set
    End Property

    Property IsBalance As Boolean
        Get
            Return _IsBalance
        End Get
        Set(ByVal value As Boolean)
            _IsBalance = value
            OnPropertyChanged("IsBalance")
        End Set
    End Property

    Property Notice As String
        Get
            Return _Notice
        End Get
        Set(ByVal value As String)
            _Notice = value
            OnPropertyChanged("Notice")
        End Set
    End Property
End Class
End Namespace
