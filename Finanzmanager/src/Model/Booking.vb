' Bindable model of one booking, with amount, date, purpose, category, kind and bank account, plus
' optional links to a regular booking, a document and an offset booking. Stored properties are
' backed by fields and announce themselves when set. Derived properties are recomputed from those
' fields on every read, so they are only as current as the last stored change. The copy
' constructor mostly writes fields directly and therefore raises almost no events. Validity, the
' display type and the short identifier all come from these stored values, not from any lookup.
Imports System.ComponentModel
Imports System.Windows.Media

Namespace Finanzmanager.Model
''' <summary>
''' One booking. Type, Month, Year, UniqueID, IsRegular, HasDocument and IsValid are computed on
''' each read and raise no PropertyChanged of their own. SolidColorBrush and Type are the exceptions,
''' because the Color setter announces SolidColorBrush and the Kind setter announces Type.
''' </summary>
Public Class Booking
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' IDs default to 0, which IsValid and HasDocument treat as unset; a new booking's date is the
    ''' moment of construction.
    ''' </summary>
    Private _ID As Integer = 0
    Private _Purpose As String = String.Empty
    Private _Date As Date = Now
    Private _Amount As Decimal = 0
    Private _Category As String = String.Empty
    Private _CategoryID As Integer = 0
    Private _FullCategoryName As String = String.Empty
    Private _Notice As String = String.Empty
    Private _Kind As String = String.Empty
    Private _KindTranslated As String = String.Empty
    Private _Typ As String = String.Empty
    Private _UserID As Integer = 0
    ''' <summary>
    ''' -1 means no regular booking. Type is empty only while this value is below 0, but IsRegular
    ''' needs it above 0, so a value of 0 gives a non-empty Type while IsRegular is False.
    ''' </summary>
    Private _RegularBookingID As Integer = -1
    Private _BankAccountID As Integer = 0
    Private _DocumentID As Integer = 0
    Private _Color As Color = Colors.Black
    Private _BankAccountName As String = String.Empty
    Private _IsOffsetBooking As Boolean = False
    Private _OffsetBookingID As Integer = 0
    Private _OffsetBankAccountID As Integer = 0

    ''' <summary>
    ''' IsCarryOver starts False, so UniqueID is built unless the flag is set later.
    ''' </summary>
    Sub New()
        Me.IsCarryOver = False
    End Sub

    ''' <summary>
    ''' Copies the stored values from Booking straight into the backing fields, so no
    ''' PropertyChanged fires for them.
    ''' </summary>
    Sub New(Booking As Booking)
        With Booking
            _Kind = .Kind
            _KindTranslated = .KindTranslated
            _Amount = .Amount
            _Purpose = .Purpose
            _Date = .Date
            _ID = .ID
            _Category = .Category
            _CategoryID = .CategoryID
            _Typ = .Type
            _UserID = .UserID
            ' This is the one assignment that goes through a setter, so it alone raises
            ' PropertyChanged while copying, before any listener can have subscribed.
            Me.FullCategoryName = .FullCategoryName
            _RegularBookingID = .RegularBookingID
            _BankAccountID = .BankAccountID
            _DocumentID = .DocumentID
            _Notice = .Notice
            _IsOffsetBooking = .IsOffsetBooking
            _OffsetBookingID = .OffsetBookingID
            _OffsetBankAccountID = .OffsetBankAccountID
        End With
    End Sub

    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    Property Color As Color
        Get
            Return _Color
        End Get
        Set(ByVal Value As Color)
            _Color = Value
            OnPropertyChanged("Color")
            ' SolidColorBrush is derived from Color, so a binding to the brush refreshes only
            ' because of this second notification.
            OnPropertyChanged("SolidColorBrush")
        End Set
    End Property

    ReadOnly Property SolidColorBrush As SolidColorBrush
        Get
            ' Returns a new brush on each read rather than a cached one.
            Return New SolidColorBrush(Color)
        End Get
    End Property

    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
            OnPropertyChanged("ID")
        End Set
    End Property

    Property Purpose As String
        Get
            Return _Purpose
        End Get
        Set(ByVal Value As String)
            _Purpose = Value
            OnPropertyChanged("Purpose")
        End Set
    End Property

    Property [Date] As Date
        Get
            If IsNothing(_Date) Then
                Return Nothing
            End If
            ' Returns only the date part. The field keeps the full time given to the setter, and
            ' Month and Year are derived from this trimmed value.
            Return _Date.Date
        End Get
        Set(ByVal Value As Date)
            _Date = Value
            OnPropertyChanged("Date")
        End Set
    End Property

    Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal Value As Decimal)
            _Amount = Value
            OnPropertyChanged("Amount")
        End Set
    End Property

    Property Category As String
        Get
            Return _Category
        End Get
        Set(ByVal Value As String)
            _Category = Value
            OnPropertyChanged("Category")
        End Set
    End Property

    Property CategoryID As Integer
        Get
            Return _CategoryID
        End Get
        Set(ByVal Value As Integer)
            _CategoryID = Value
            OnPropertyChanged("CategoryID")
        End Set
    End Property

    Property FullCategoryName As String
        Get
            Return _FullCategoryName
        End Get
        Set(Value As String)
            _FullCategoryName = Value
            OnPropertyChanged("FullCategoryName")
        End Set
    End Property

    Property Notice As String
        Get
            Return _Notice
        End Get
        Set(ByVal Value As String)
            _Notice = Value
            OnPropertyChanged("Notice")
        End Set
    End Property

    Property Kind As String
        Get
            Return _Kind
        End Get
        Set(ByVal Value As String)
            _Kind = Value
            OnPropertyChanged("Kind")
            OnPropertyChanged("Type")
        End Set
    End Property

    Property KindTranslated As String
        Get
            Return _KindTranslated
        End Get
        Set(ByVal Value As String)
            _KindTranslated = Value
            OnPropertyChanged("KindTranslated")
        End Set
    End Property

    ''' <summary>
    ''' Example: RegularBookingID -1 gives an empty string; RegularBookingID 3 with Kind "Ausgabe"
    ''' gives "Fixkosten"; RegularBookingID 3 with any other Kind, empty included, gives
    ''' "Fixbezüge".
    ''' </summary>
    ReadOnly Property Type As String
        Get
            If RegularBookingID < 0 Then
                Return String.Empty
            End If

            If String.IsNullOrEmpty(Kind) OrElse Kind <> "Ausgabe" Then
                Return "Fixbezüge"
            End If

            Return "Fixkosten"
        End Get
    End Property

    Property UserID As Integer
        Get
            Return _UserID
        End Get
        Set(ByVal Value As Integer)
            _UserID = Value
            OnPropertyChanged("UserID")
        End Set
    End Property

    ReadOnly Property Month As Byte
        Get
            ' A month is always 1 to 12, so the conversion to Byte cannot overflow.
            Return CByte([Date].Month)
        End Get
    End Property

    Property RegularBookingID As Integer
        Get
            Return _RegularBookingID
        End Get
        Set(Value As Integer)
            _RegularBookingID = Value
            OnPropertyChanged("RegularBookingID")
        End Set
    End Property

    Property BankAccountID As Integer
        Get
            Return _BankAccountID
        End Get
        Set(Value As Integer)
            _BankAccountID = Value
            OnPropertyChanged("BankAccountID")
        End Set
    End Property

    ReadOnly Property Year As Integer
        Get
            Return [Date].Year
        End Get
    End Property

    Property DocumentID As Integer
        Get
            Return _DocumentID
        End Get
        Set(Value As Integer)
            _DocumentID = Value
            OnPropertyChanged("DocumentID")
        End Set
    End Property

    ''' <summary>
    ''' Built from the first letter of KindTranslated, a space, the ID padded to four digits, "/"
    ''' and the Year. For example, KindTranslated "Einnahme" with ID 42 gives "E 0042/" followed by
    ''' the year, while ID 12345 keeps all five digits.
    ''' </summary>
    ReadOnly Property UniqueID As String
        Get
            If Not String.IsNullOrWhiteSpace(Me.KindTranslated) Then
                If Not String.IsNullOrWhiteSpace(Me.ID) Then
                    If Not String.IsNullOrWhiteSpace(Me.[Date]) Then
                        If Len(Me.KindTranslated) >= 1 Then
                            ' Carry-over bookings get no identifier, even when every other part is
                            ' present.
                            If IsCarryOver Then
                                Return String.Empty
                            End If

                            Return Left(Me.KindTranslated, 1) & " " & Format(Me.ID, "0000") & "/" & Me.Year
                        End If
                    End If
                End If
            End If

            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Auto-implemented and raises no PropertyChanged, so bindings do not see changes to it.
    ''' </summary>
    Property IsCarryOver As Boolean

    ReadOnly Property IsRegular As Boolean
        Get
            If Me.RegularBookingID > 0 Then
                Return True
            End If

            Return False
        End Get
    End Property


    ReadOnly Property HasDocument As Boolean
        Get
            ' Zero and negative IDs both mean that no document is attached.
            If Me.DocumentID <= 0 Then
                Return False
            End If

            Return True
        End Get
    End Property

    Property BankAccountName As String
        Get
            Return _BankAccountName
        End Get
        Set(Value As String)
            _BankAccountName = Value
            OnPropertyChanged("BankAccountName")
        End Set
    End Property

    Property IsOffsetBooking As Boolean
        Get
            Return _IsOffsetBooking
        End Get
        Set(Value As Boolean)
            _IsOffsetBooking = Value
            OnPropertyChanged("IsOffsetBooking")
        End Set
    End Property

    Property OffsetBookingID As Integer
        Get
            Return _OffsetBookingID
        End Get
        Set(Value As Integer)
            _OffsetBookingID = Value
            OnPropertyChanged("OffsetBookingID")
        End Set
    End Property

    Property OffsetBankAccountID As Integer
        Get
            Return _OffsetBankAccountID
        End Get
        Set(Value As Integer)
            _OffsetBankAccountID = Value
            OnPropertyChanged("OffsetBankAccountID")
        End Set
    End Property

    ''' <summary>
    ''' Evaluated afresh on each read and never announced, so a bound view must re-read it after
    ''' edits.
    ''' </summary>
    ReadOnly Property IsValid As Boolean
        Get
            Return CheckIsValid()
        End Get
    End Property

    Private Function CheckIsValid() As Boolean
        ' Starts True and can only switch to False; the checks do not return early, so all of them
        ' run.
        Dim Result As Boolean = True

        If Me.CategoryID <= 0 Then
            Result = False
        End If

        If Me.IsOffsetBooking Then
            ' Rejects an offset booking that names a target account but no source account, for
            ' example BankAccountID 0 with OffsetBankAccountID 5. With both set to 0, the booking
            ' passes this check.
            If Me.BankAccountID <= 0 AndAlso Me.OffsetBankAccountID > 0 Then
                Result = False
            End If

            ' Rejects an offset booking that uses the same account on both sides, for example
            ' BankAccountID 3 with OffsetBankAccountID 3.
            If Me.BankAccountID > 0 AndAlso Me.OffsetBankAccountID > 0 AndAlso Me.OffsetBankAccountID = Me.BankAccountID Then
                Result = False
            End If
        End If

        Return Result
    End Function

    Public Overrides Function ToString() As String
        ' Joins ID, "#" and Purpose; for example, ID 7 with Purpose "Miete" gives "7#Miete".
        Return Me.ID & "#" & Me.Purpose
    End Function

End Class
End Namespace
