' Models an application user with name, identifier, password text, a default-user flag and a
' data-hiding flag. Every setter stores the value and then raises PropertyChanged with that
' property's name, so bound views update. A new user has ID -2 rather than 0 until an ID is
' assigned. HideMyData starts switched on.
Imports System.ComponentModel

Namespace Finanzmanager.Model
''' <summary>
''' Model of an user
''' </summary>
Public Class User : Implements INotifyPropertyChanged

#Region " New "
    Public Sub New()
        MyBase.new()

    End Sub
#End Region

#Region " INotifyPropertychanged implementation "
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Used by every setter after the backing field has changed, so handlers reading the property
    ''' already see the new value.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
    End Sub
#End Region

#Region " Properties "

    Private _Name As String = String.Empty
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' Starts at -2, so code that distinguishes a user not yet assigned an ID must test for this
    ''' value rather than 0.
    ''' </summary>
    Private _ID As Integer = -2
    ''' <summary>
    ''' ID
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
            OnPropertyChanged("ID")
        End Set
    End Property

    ''' <summary>
    ''' Stores whatever string is assigned and raises a change notification like the other
    ''' properties. No transformation happens here.
    ''' </summary>
    Private _Passwort As String = String.Empty
    ''' <summary>
    ''' Password
    ''' </summary>
    Public Property Passwort() As String
        Get
            Return _Passwort
        End Get
        Set(value As String)
            _Passwort = value
            OnPropertyChanged("Passwort")
        End Set
    End Property

    Private _isDefault As Boolean = False
    ''' <summary>
    ''' Is this user the default user
    ''' </summary>
    Public Property isDefault() As Boolean
        Get
            Return _isDefault
        End Get
        Set(value As Boolean)
            _isDefault = value
            OnPropertyChanged("isDefault")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a newly created user has the hiding option enabled until it is set
    ''' otherwise.
    ''' </summary>
    Private _HideMyData As Boolean = True
    Public Property HideMyData() As Boolean
        Get
            Return _HideMyData
        End Get
        Set(value As Boolean)
            _HideMyData = value
            OnPropertyChanged("HideMyData")
        End Set
    End Property


#End Region

End Class
End Namespace
