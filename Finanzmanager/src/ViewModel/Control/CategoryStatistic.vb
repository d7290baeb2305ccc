Namespace Finanzmanager.ViewModel.Control
''' <summary>
''' Stellt eine Kategorie eines Cashflows als Statistik dar
''' </summary>
Public Class CategoryStatistic
    Inherits Model.Category

    ''' <summary>
    ''' Erzeugt ein neues Kategorie-Control.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Erzeugt eine neue Kategorie aus einem alten Kategorie-Control
    ''' </summary>
    Public Sub New(ByVal defaultContent As CategoryStatistic)
        ' The Category part is passed to the base constructor. The lines below copy only the
        ' listed statistic values from the given object.
        MyBase.New(defaultContent)

        ' defaultContent must not be Nothing. Reading its values here would otherwise throw a
        ' NullReferenceException.
        With defaultContent
            ' Copied unchanged. An unset source date stays Date.MinValue (01.01.0001).
            Me.DateOfMaxValue = .DateOfMaxValue
            Me.MaxValue = .MaxValue
            Me.MonthlyAverage = .MonthlyAverage
            Me.ValuePerBooking = .ValuePerBooking
            Me.BookingCount = .BookingCount
            Me.DifferencePercentPreviousMonth = .DifferencePercentPreviousMonth
            Me.DifferencePercentThisMonth = .DifferencePercentThisMonth
            Me.DifferenceValuePreviousMonth = .DifferenceValuePreviousMonth
            Me.DifferenceValueThisMonth = .DifferenceValueThisMonth
        End With
    End Sub

    ''' <summary>
    ''' Gibt oder setzt den durschnittlichen Wert eines Kassenbuchs
    ''' </summary>
    Public Property ValuePerBooking As Decimal = 0

    ''' <summary>
    ''' Gibt oder setzt den monatlichen Durschnittswert in dieser Kategorie
    ''' </summary>
    Public Property MonthlyAverage As Decimal = 0

    ''' <summary>
    ''' Gibt oder setzt die Gesamtmenge der Bücher, welche mit dieser Kategorie verknüpft sind.
    ''' </summary>
    Public Property BookingCount As Integer = 0

    ''' <summary>
    ''' Gibt oder setzt den höchsten Wert eines Buchs in dieser Kategorie
    ''' </summary>
    Public Property MaxValue As Decimal = 0

    ''' <summary>
    ''' Gibt oder setzt den Tag an dem das Buch mit dem höchsten Wert ausgeführt wurde.
    ''' </summary>
    Public Property DateOfMaxValue As Date

    ''' <summary>
    ''' Gibt oder setzt den Unterschied zum letzten Monat in Turnover
    ''' </summary>
    Public Property DifferenceValueThisMonth As Decimal = 0

    ''' <summary>
    ''' Gibt oder setzt den Unterschied zum letzten Monat in Prozent
    ''' </summary>
    Public Property DifferencePercentThisMonth As Single = 0F

    ''' <summary>
    ''' Gibt oder setzt den Unterschied zum vorletzten Monat in Turnover
    ''' </summary>
    Public Property DifferenceValuePreviousMonth As Decimal = 0

    ''' <summary>
    ''' Gibt oder setzt den Unterschied zum vorletzten Monat in Prozent
    ''' </summary>
    Public Property DifferencePercentPreviousMonth As Single = 0F


End Class
End Namespace
