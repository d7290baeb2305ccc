' Describes a recurring booking on top of Booking: an interval type, a free-form interval
' constraint string, start and end dates, an open-end flag and a flag for booking against the
' reversed overall sum. Start and end dates are reduced to a whole day by formatting them with
' ToShortDateString. The resulting string is then converted back to Date, which drops the time
' part. For example, a value holding 14:30 is stored and read back as 00:00 of the same day. Both
' conversions use the current culture's short date format.
Imports Finanzmanager.Enums

Namespace Finanzmanager.Model
Public Class RegularBooking : Inherits Booking

#Region " New "
    Public Sub New()
        MyBase.new()

    End Sub

    ''' <summary>
    ''' Assigns the backing fields directly, so the copy raises no PropertyChanged. The dates are
    ''' read through the getters, which already return them without a time.
    ''' </summary>
    Public Sub New(ByVal Booking As RegularBooking)
        MyBase.New(Booking)

        With Booking
            Me._EndDate = .EndDate
            Me._Intervall = .Intervall
            Me._IntervallDate = ._IntervallDate
            Me._IsIntervall = ._IsIntervall
            Me._ReverseBook = .ReverseBook
            Me._StartDate = .StartDate
            Me._IsOpenEnd = .IsOpenEnd
        End With
    End Sub
#End Region

#Region " Properties "
    Private _ReverseBook As Boolean = True
    ''' <summary>
    ''' Should this transaction book with reverse overall sum
    ''' </summary>
    Public Property ReverseBook() As Boolean
        Get
            Return _ReverseBook
        End Get
        Set(value As Boolean)
            _ReverseBook = value
            OnPropertyChanged("ReverseBook")
        End Set
    End Property

    ''' <summary>
    ''' New recurring bookings default to the Monatlich interval until another IntervallTypes value
    ''' is set.
    ''' </summary>
    Private _Intervall As IntervallTypes = IntervallTypes.Monatlich
    ''' <summary>
    ''' Intervalltypes of this regular booking
    ''' </summary>
    Public Property Intervall() As IntervallTypes
        Get
            Return _Intervall
        End Get
        Set(value As IntervallTypes)
            _Intervall = value
            OnPropertyChanged("Intervall")
        End Set
    End Property

    Private _IntervallDate As String = String.Empty
    ''' <summary>
    ''' Intervall constraints
    ''' </summary>
    Public Property IntervallDate() As String
        Get
            Return _IntervallDate
        End Get
        Set(value As String)
            _IntervallDate = value
            OnPropertyChanged("IntervallDate")
        End Set
    End Property

    Private _IsIntervall As Boolean = True
    ''' <summary>
    ''' Is this transaction a regular transaction ?
    ''' </summary>
    Public Property IsIntervall() As Boolean
        Get
            Return _IsIntervall
        End Get
        Set(value As Boolean)
            _IsIntervall = value
            OnPropertyChanged("IsIntervall")
        End Set
    End Property

    ''' <summary>
    ''' The field initializer truncates too, so a freshly created booking starts today at midnight
    ''' rather than at the current time.
    ''' </summary>
    Private _StartDate As Date = Now.ToShortDateString
    ''' <summary>
    ''' Startdate of form 'dd.mm.yyyy' with out any time
    ''' </summary>
    Public Property StartDate() As Date
        Get
            ' Truncates again on every read. A value placed in the field by any path still comes
            ' back without a time.
            Return _StartDate.ToShortDateString
        End Get
        Set(value As Date)
            ' The incoming value is stored as a date at midnight. Code comparing StartDate must
            ' not expect the time it passed in.
            _StartDate = value.ToShortDateString
            OnPropertyChanged("StartDate")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to five years after construction, reduced to midnight the same way as the start
    ''' date.
    ''' </summary>
    Private _EndDate As Date = Now.AddYears(5).ToShortDateString
    ''' <summary>
    ''' Enddate of form 'dd.mm.yyyy' with out any time
    ''' </summary>
    Public Property EndDate() As Date
        Get
            Return _EndDate.ToShortDateString
        End Get
        Set(value As Date)
            _EndDate = value.ToShortDateString
            OnPropertyChanged("EndDate")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so EndDate applies unless this flag is switched on.
    ''' </summary>
    Private _IsOpenEnd As Boolean = False
    ''' <summary>
    ''' Is the enddate open ?
    ''' </summary>
    Public Property IsOpenEnd() As Boolean
        Get
            Return _IsOpenEnd
        End Get
        Set(value As Boolean)
            _IsOpenEnd = value
            OnPropertyChanged("IsOpenEnd")
        End Set
    End Property
#End Region


End Class
End Namespace
