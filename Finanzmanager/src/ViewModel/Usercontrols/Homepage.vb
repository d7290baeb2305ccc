' Computes the selected bank account's revenue and expenditure for the chosen month and exposes
' them as bindable Decimal properties. Calculate reads the month's bookings from ProgramInfo and
' sorts them into regular and one-off revenue and expenditure. It then assigns each property, and
' each setter raises PropertyChanged. Recalculation happens when bank account balances or the
' selected account change, when the previous-month carry-over setting changes, and whenever the
' view is switched to.
Imports System.Windows
Imports Finanzmanager.Classes
Imports Finanzmanager.Model
Namespace Finanzmanager.ViewModel.Usercontrols
Public Class Homepage
    Inherits WorkspaceBase
#Region "Attributes"
    Private _Revenue As Decimal
    Private _Expenditure As Decimal
    Private _RegularExpenditure As Decimal
    Private _RegularRevenue As Decimal
    Private _Remaining As Decimal
    Private _TotalRevenue As Decimal
    Private _TotalExpenditure As Decimal
#End Region
#Region "Constructor"
    Public Sub New(Name As String)
        MyBase.New(Name)
        ' ProgramSetting is wired up by hand here. ProgramInfos changes come in through the
        ' Handles clause instead.
        AddHandler ProgramSetting.PropertyChanged, AddressOf ProgamSettings_PropertyChanged

    End Sub

#End Region
#Region "Properties"
    Public Property Revenue() As Decimal
        Get
            Return Me._Revenue
        End Get
        Set(ByVal value As Decimal)
            Me._Revenue = value
            OnPropertyChanged("Revenue")
        End Set
    End Property
    Public Property Expenditure() As Decimal
        Get
            Return Me._Expenditure
        End Get
        Set(ByVal value As Decimal)
            Me._Expenditure = value
            OnPropertyChanged("Expenditure")
        End Set
    End Property
    Public Property RegularExpenditure() As Decimal
        Get
            Return Me._RegularExpenditure
        End Get
        Set(ByVal value As Decimal)
            Me._RegularExpenditure = value
            OnPropertyChanged("RegularExpenditure")
        End Set
    End Property
    Public Property RegularRevenue() As Decimal
        Get
            Return Me._RegularRevenue
        End Get
        Set(ByVal value As Decimal)
            Me._RegularRevenue = value
            OnPropertyChanged("RegularRevenue")
        End Set
    End Property
    Public Property Remaining() As Decimal
        Get
            Return Me._Remaining
        End Get
        Set(ByVal value As Decimal)
            Me._Remaining = value
            OnPropertyChanged("Remaining")
        End Set
    End Property

    Public Property TotalRevenue As Decimal
        Get
            Return _TotalRevenue
        End Get
        Set(value As Decimal)
            _TotalRevenue = value
            OnPropertyChanged("TotalRevenue")
        End Set
    End Property

    Public Property TotalExpenditure As Decimal
        Get
            Return _TotalExpenditure
        End Get
        Set(value As Decimal)
            _TotalExpenditure = value
            OnPropertyChanged("TotalExpenditure")
        End Set
    End Property

    Public ReadOnly Property CurrencySigns As String
        Get
            Return Functions.Common.CurrencySigns
        End Get
    End Property

    ''' <summary>
    ''' Has no backing field, so both change handlers raise its notification themselves after
    ''' recalculating.
    ''' </summary>
    Public ReadOnly Property ShowCarryOver As Visibility
        Get
            If Not ProgramSetting.ConsiderPreviousMonthProfit Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

#End Region
#Region "Methods"
    Private Sub ProgammInfos_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _ProgramInfos.PropertyChanged
        ' Lowercasing both sides makes the property name match case-insensitive.
        Select Case LCase(e.PropertyName)
            Case LCase("BankAccountBalances"), LCase("SelectedBankAccount")
                Calculate()
                OnPropertyChanged("ShowCarryOver")
        End Select
    End Sub

    Private Sub ProgamSettings_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Select Case LCase(e.PropertyName)
            Case LCase("ConsiderPreviousMonthProfit")
                Calculate()
                OnPropertyChanged("ShowCarryOver")
        End Select
    End Sub

    Private Sub Calculate()
        ' With no account selected, or during startup, nothing is computed and every figure keeps
        ' its previous value.
        If IsNothing(ProgramInfo.SelectedBankAccount) Then Exit Sub
        If ProgramInfo.IsApplicationOnStartup Then Exit Sub
        Dim lMonthBookings As List(Of Booking)
        ' A negative ID is treated as covering every account, so all month bookings are taken
        ' unfiltered. Otherwise only bookings of that account are kept.
        If ProgramInfo.SelectedBankAccount.ID < 0 Then
            lMonthBookings = ProgramInfo.MonthBookings.ToList()
        Else
            lMonthBookings = ProgramInfo.MonthBookings.ToList.FindAll(Function(lBooking) lBooking.BankAccount.ID = ProgramInfo.SelectedBankAccount.ID)
        End If
        Dim lExpenditure As Decimal = 0
        Dim lRegularExpenditure As Decimal = 0
        Dim lRegularRevenue As Decimal = 0
        Dim lRevenue As Decimal = 0
        For Each lBooking As Booking In lMonthBookings
            ' Offset bookings are skipped only in the all-accounts case. For a single account they
            ' are counted like any other booking.
            If ProgramInfo.SelectedBankAccount.ID < 0 AndAlso lBooking.IsOffsetBooking Then
                Continue For
            End If
            ' Regularity is checked first. Any booking that is not an "Ausgabe" lands in one of
            ' the revenue sums, even when its Kind is neither label. Example: regular "Ausgabe"
            ' 50, one-off "Ausgabe" 20 and one-off "Einnahmen" 100 give RegularExpenditure 50,
            ' Expenditure 20 and Revenue 100.
            If lBooking.IsRegular AndAlso lBooking.Kind = "Ausgabe" Then
                lRegularExpenditure += lBooking.Amount
            ElseIf lBooking.IsRegular AndAlso lBooking.Kind = "Einnahmen" Then
                lRegularRevenue += lBooking.Amount
            ElseIf lBooking.Kind = "Ausgabe" Then
                lExpenditure += lBooking.Amount
            Else
                lRevenue += lBooking.Amount
            End If
        Next
        Revenue = lRevenue
        Expenditure = lExpenditure
        RegularExpenditure = lRegularExpenditure
        RegularRevenue = lRegularRevenue
        ' Totals combine the one-off and regular sums. With the example above, TotalRevenue is 100
        ' and TotalExpenditure is 70.
        TotalRevenue = lRevenue + lRegularRevenue
        TotalExpenditure = lExpenditure + lRegularExpenditure

        ' With carry-over enabled, Remaining ignores the sums computed here and takes
        ' ProgramInfo's month balance for the selected account, month and year.
        If ProgramSetting.ConsiderPreviousMonthProfit Then
            Remaining = ProgramInfo.GetMonthBankBalance(ProgramInfo.SelectedBankAccount, ProgramInfo.SelectedMonth, CInt(ProgramInfo.SelectedYear), True)
        Else
            ' Without carry-over, the result is the plain monthly difference. With the example
            ' above: 100 + 0 - (20 + 50) = 30.
            Remaining = lRevenue + lRegularRevenue - (lExpenditure + lRegularExpenditure)
        End If
    End Sub

    ''' <summary>
    ''' Recalculating on every switch keeps the figures current after bookings change while another
    ''' view was active.
    ''' </summary>
    Public Overrides Sub isSwitchToView()
        Calculate()
    End Sub

#End Region
End Class
End Namespace
