' Extends Booking with two flags used while importing: whether an entry already came in through an
' import and whether it is selected to be imported. Copying from another ImportBooking carries
' both flags over. Copying from a plain Booking leaves the defaults: not imported and selected.
Namespace Finanzmanager.Model
''' <summary>
''' Model of an booking
''' </summary>
Public Class ImportBooking : Inherits Booking

#Region " New "
    Public Sub New()
        MyBase.new()

    End Sub

    Public Sub New(ByVal Booking As ImportBooking)
        MyBase.New(Booking)

        With Booking
            ' Writes the backing fields directly, so no PropertyChanged is raised for these two
            ' flags during the copy.
            Me._IsImported = ._IsImported
            Me._ImportMe = ._ImportMe
        End With
    End Sub

    Public Sub New(ByVal Booking As Booking)
        MyBase.New(Booking)

    End Sub
#End Region


#Region " Properties "
    Private _IsImported As Boolean = False
    ''' <summary>
    ''' Is this transaction imported?
    ''' </summary>
    Public Property IsImported() As Boolean
        Get
            Return _IsImported
        End Get
        Set(value As Boolean)
            _IsImported = value
            OnPropertyChanged("IsImported")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so every new or converted entry starts selected for import.
    ''' </summary>
    Private _ImportMe As Boolean = True
    ''' <summary>
    ''' Should this transaction imported?
    ''' </summary>
    Public Property ImportMe() As Boolean
        Get
            Return _ImportMe
        End Get
        Set(value As Boolean)
            _ImportMe = value
            OnPropertyChanged("ImportMe")
        End Set
    End Property


#End Region

End Class
End Namespace
