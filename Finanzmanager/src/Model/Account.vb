' Data object for one stored account entry holding login details, a website, a note and a
' category. Every setter stores its value and raises PropertyChanged with the property's own name,
' even when the value is unchanged, so bound views refresh. The copy constructor goes through
' those setters, but listeners can only attach afterwards, so nobody hears the copy being made.
' The category is held twice, as KategorieID and as the Kategorie text, and nothing here keeps the
' two in step.
Imports System.ComponentModel

Namespace Finanzmanager.Model
Public Class Account
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used by every setter; the string passed must match the property name exactly, or bindings to
    ''' that property will not react.
    ''' </summary>
    Private Sub OnPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' IDs and the icon default to 0 and strings default to empty, never Nothing, so a fresh
    ''' Account can be bound and concatenated without null checks.
    ''' </summary>
    Private _ID As Integer = 0
    Private _Name As String = String.Empty
    Private _Benutzer As String = String.Empty
    Private _EMail As String = String.Empty
    Private _Passwort As String = String.Empty
    Private _Webseite As String = String.Empty
    Private _Notiz As String = String.Empty
    Private _KategorieID As Integer = 0
    Private _Icon As Integer = 0
    Private _Kategorie As String = String.Empty

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies all ten values from FMAccount, each through its setter; passing Nothing throws a
    ''' NullReferenceException at the first member access.
    ''' </summary>
    Public Sub New(FMAccount As Model.Account)
        With FMAccount
            ID = .ID
            Benutzer = .Benutzer
            EMail = .EMail
            Icon = .Icon
            KategorieID = .KategorieID
            Kategorie = .Kategorie
            Name = .Name
            Notiz = .Notiz
            Passwort = .Passwort
            Webseite = .Webseite
        End With
    End Sub

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
            OnPropertyChanged("ID")
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Public Property Benutzer As String
        Get
            Return _Benutzer
        End Get
        Set(ByVal value As String)
            _Benutzer = value
            OnPropertyChanged("Benutzer")
        End Set
    End Property

    Public Property EMail As String
        Get
            Return _EMail
        End Get
        Set(ByVal value As String)
            _EMail = value
            OnPropertyChanged("EMail")
        End Set
    End Property

    Public Property Passwort As String
        Get
            Return _Passwort
        End Get
        Set(ByVal value As String)
            _Passwort = value
            OnPropertyChanged("Passwort")
        End Set
    End Property

    Public Property Webseite As String
        Get
            Return _Webseite
        End Get
        Set(ByVal value As String)
            _Webseite = value
            OnPropertyChanged("Webseite")
        End Set
    End Property

    Public Property Notiz As String
        Get
            Return _Notiz
        End Get
        Set(ByVal value As String)
            _Notiz = value
            OnPropertyChanged("Notiz")
        End Set
    End Property

    Public Property KategorieID As Integer
        Get
            Return _KategorieID
        End Get
        Set(ByVal value As Integer)
            _KategorieID = value
            OnPropertyChanged("KategorieID")
        End Set
    End Property

    Public Property Icon As Integer
        Get
            Return _Icon
        End Get
        Set(ByVal value As Integer)
            _Icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property

    Public Property Kategorie As String
        Get
            Return _Kategorie
        End Get
        Set(ByVal value As String)
            _Kategorie = value
            OnPropertyChanged("Kategorie")
        End Set
    End Property

End Class
End Namespace
