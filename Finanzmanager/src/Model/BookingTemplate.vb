' A Booking used as a reusable template, which adds a description that falls back to the purpose
' while none is set.
Namespace Finanzmanager.Model
Public Class BookingTemplate
    Inherits Booking

    Private _Description As String = String.Empty

    Sub New()

    End Sub

    Sub New(BookingTemplate As BookingTemplate)
        ' Chains to the Booking overload below, then copies Description through its getter. As a
        ' result, a source with no description of its own hands over its Purpose as an explicit
        ' description.
        Me.New(CType(BookingTemplate, Booking))
        With BookingTemplate
            Description = .Description
        End With
    End Sub

    ''' <summary>
    ''' Copies through the setters, so each assignment raises PropertyChanged; the date and color
    ''' are not taken over.
    ''' </summary>
    Sub New(BookingTemplate As Booking)
        With BookingTemplate
            Me.ID = .ID
            Me.Purpose = .Purpose
            Me.Amount = .Amount
            Me.Notice = .Notice
            Me.Kind = .Kind
            Me.Category = .Category
            Me.CategoryID = .CategoryID
            Me.UserID = .UserID
            Me.BankAccountID = .BankAccountID
            Me.IsOffsetBooking = .IsOffsetBooking
            Me.OffsetBookingID = .OffsetBookingID
            Me.OffsetBankAccountID = .OffsetBankAccountID

        End With
    End Sub

    Public Property Description As String
        Get
            If Not String.IsNullOrEmpty(_Description) Then
                Return _Description
            End If

            Return Purpose
        End Get
        Set(value As String)
            _Description = value
            OnPropertyChanged("Description")
        End Set
    End Property

End Class
End Namespace
